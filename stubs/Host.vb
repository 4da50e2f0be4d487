' Stand-in for Excel's process with the VSTO runtime: the host program. It opens a workbook,
' loads the add-in into an AppDomain of its own as VSTO does, and shows a window with the ribbon
' and the active sheet as a grid.
' Usage: ExcelHost.exe AddIn.dll [Workbook.xlsx]

Namespace ExcelHost
    Module Program
        <STAThread>
        Sub Main(ByVal args As String())
            Dim addInPath = IO.Path.GetFullPath(args(0))
            Dim bookPath = If(args.Length > 1, IO.Path.GetFullPath(args(1)), Nothing)
            Dim setup As New AppDomainSetup With {.ApplicationBase = IO.Path.GetDirectoryName(addInPath)}
            Dim domain = AppDomain.CreateDomain(IO.Path.GetFileNameWithoutExtension(addInPath), Nothing, setup)
            Dim session = CType(domain.CreateInstanceFromAndUnwrap(GetType(Session).Assembly.Location, GetType(Session).FullName), Session)
            session.Run(addInPath, bookPath)
        End Sub
    End Module

    ''' <summary>Runs in the add-in's AppDomain.</summary>
    Public Class Session
        Inherits MarshalByRefObject

        Public Sub Run(ByVal addInPath As String, ByVal bookPath As String)
            Dim window = Start(Reflection.Assembly.LoadFrom(addInPath), bookPath)
            System.Windows.Forms.Application.Run(window)
        End Sub

        ''' <summary>Opens the workbook, loads the add-in and shows the window, which raises
        ''' WorkbookActivate. Closing the window raises WorkbookDeactivate and shuts the add-in
        ''' down.</summary>
        Friend Shared Function Start(ByVal addInAssembly As Reflection.Assembly, ByVal bookPath As String) As HostWindow
            ' Excel's own culture here, in which the add-in's "1,000" reads as a thousand.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Dim app As New Excel.Application
            Dim book = app.Open(bookPath)
            Dim addIn = Load(app, addInAssembly)
            Dim window As New HostWindow(app, addIn.ribbons)
            ' WorkbookActivate is raised only once, when the window first appears. Excel raises it
            ' each time the workbook becomes active again.
            AddHandler window.Shown, Sub() app.OnWorkbookActivate(book)
            AddHandler window.FormClosed,
                Sub()
                    app.OnWorkbookDeactivate(book)
                    addIn.addIn.Stop()
                End Sub
            window.Show()
            Return window
        End Function

        ''' <summary>Constructs the class that carries StartupObject, starts it, then creates one
        ''' instance of each ribbon class and raises its Load.</summary>
        Private Shared Function Load(ByVal app As Excel.Application, ByVal assembly As Reflection.Assembly) As (addIn As Microsoft.Office.Tools.AddInBase, ribbons As List(Of RibbonBase))
            Dim factory As New Microsoft.Office.Tools.Excel.ApplicationFactory
            Dim entry = assembly.GetTypes().First(Function(t) t.IsDefined(GetType(Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute), False))
            Dim addIn = CType(Activator.CreateInstance(entry, factory, New Services(app)), Microsoft.Office.Tools.AddInBase)
            addIn.Start()
            For Each ribbonClass In assembly.GetTypes().Where(Function(t) GetType(RibbonBase).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
                Activator.CreateInstance(ribbonClass)
            Next
            Dim ribbons = factory.GetRibbonFactory().Ribbons
            ribbons.ForEach(Sub(r) r.OnLoad())
            Return (addIn, ribbons)
        End Function

        Private Class Services
            Implements IServiceProvider

            Private ReadOnly app As Excel.Application

            Public Sub New(ByVal app As Excel.Application)
                Me.app = app
            End Sub

            Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
                Return If(serviceType Is GetType(Excel.Application), app, Nothing)
            End Function
        End Class
    End Class

    ''' <summary>Excel's window: the ribbon's tabs, groups and buttons over the active sheet.</summary>
    Friend Class HostWindow
        Inherits Form

        Friend ReadOnly App As Excel.Application
        Friend ReadOnly Grid As New DataGridView

        Public Sub New(ByVal app As Excel.Application, ByVal ribbons As List(Of RibbonBase))
            Me.app = app
            app.Window = Me
            Text = "Excel"
            Size = New Size(900, 640)
            StartPosition = FormStartPosition.CenterScreen

            Dim ribbonBar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
            For Each ribbonTab In ribbons.SelectMany(Function(r) r.Tabs)
                ribbonBar.Controls.Add(New Label With {.Text = ribbonTab.Label, .AutoSize = True, .Padding = New Padding(4, 20, 4, 0)})
                For Each group In ribbonTab.Groups
                    Dim box As New GroupBox With {.Text = group.Label, .Visible = group.Visible}
                    Dim buttons As New FlowLayoutPanel With {.Location = New Point(4, 18), .AutoSize = True, .WrapContents = False}
                    For Each button In group.Items.OfType(Of RibbonButton)()
                        Dim control As New Button With {.Text = button.Label, .Name = button.Name, .AutoSize = True}
                        AddHandler control.Click, Sub() button.PerformClick()
                        buttons.Controls.Add(control)
                    Next
                    box.Controls.Add(buttons)
                    box.Size = buttons.PreferredSize + New Size(8, 24)
                    AddHandler group.VisibleChanged, Sub(sender, e) box.Visible = CType(sender, RibbonControl).Visible
                    ribbonBar.Controls.Add(box)
                Next
            Next

            Grid.Dock = DockStyle.Fill
            Grid.AllowUserToAddRows = False
            ' Only columns A to Z and rows 1 to 100 are shown and editable here, unlike Excel's
            ' full sheet. Cells beyond them stay in the workbook but are not displayed.
            Grid.ColumnCount = 26
            For c = 0 To Grid.ColumnCount - 1
                Grid.Columns(c).Name = XLHelper.GetColumnLetterFromNumber(c + 1)
                Grid.Columns(c).HeaderText = Grid.Columns(c).Name
                Grid.Columns(c).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
            Grid.RowCount = 100
            For r = 0 To Grid.RowCount - 1
                Grid.Rows(r).HeaderCell.Value = (r + 1).ToString()
            Next
            Grid.RowHeadersWidth = 60
            Controls.Add(Grid)
            Controls.Add(ribbonBar)
            app.CommandBars("Ribbon").Height = ribbonBar.Height

            AddHandler Grid.CellBeginEdit, Sub(sender, e) Grid(e.ColumnIndex, e.RowIndex).Value = CellAt(e.RowIndex, e.ColumnIndex).Formula
            AddHandler Grid.CellEndEdit, AddressOf EndEdit
            AddHandler Grid.SelectionChanged, AddressOf OnSelectionChanged
            AddHandler app.Changed, Sub() ShowCells()
            AddHandler Sheet.ShapeSelected, Sub() Grid.ClearSelection()
            ShowCells()
        End Sub

        Private ReadOnly Property Sheet As Excel.Worksheet
            Get
                Return CType(app.ActiveSheet, Excel.Worksheet)
            End Get
        End Property

        Private Function CellAt(ByVal row As Integer, ByVal column As Integer) As Excel.Range
            Return Sheet.Range(Grid.Columns(column).Name & (row + 1))
        End Function

        ''' <summary>What was typed into a cell becomes its Formula, as in Excel.</summary>
        Private Sub EndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            CellAt(e.RowIndex, e.ColumnIndex).Formula = If(CStr(Grid(e.ColumnIndex, e.RowIndex).Value), "")
        End Sub

        Private Sub ShowCells()
            If Grid.IsCurrentCellInEditMode Then Return
            For r = 0 To Grid.RowCount - 1
                For c = 0 To Grid.ColumnCount - 1
                    Grid(c, r).Value = Sheet.Sheet.Cell(r + 1, c + 1).GetFormattedString()
                Next
            Next
        End Sub

        Private Sub OnSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim cells = Grid.SelectedCells.Cast(Of DataGridViewCell)().
                OrderBy(Function(c) c.RowIndex).ThenBy(Function(c) c.ColumnIndex).
                Select(Function(c) Sheet.Sheet.Cell(c.RowIndex + 1, c.ColumnIndex + 1))
            If cells.Any() Then Sheet.OnSelectionChange(New Excel.Range(Sheet, cells))
        End Sub
    End Class
End Namespace
