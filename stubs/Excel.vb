' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel), which needs Excel itself.
' Each workbook is a ClosedXML workbook, which holds the cells and calculates them. Only the
' members that the add-in calls are here.

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum

    Public Enum XlReferenceType
        xlAbsolute = 1
    End Enum

    Public Class Application
        Private _screenUpdating As Boolean = True

        Public Event WorkbookActivate(ByVal Wb As Workbook)
        Public Event WorkbookDeactivate(ByVal Wb As Workbook)

        ''' <summary>Tells the host window to show the cells anew.</summary>
        Friend Event Changed As EventHandler

        ''' <summary>The host's window, whose bounds are Excel's.</summary>
        Friend Window As Form

        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction
        Public Property ActiveWorkbook As Workbook

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property

        Public Property ScreenUpdating As Boolean
            Get
                Return _screenUpdating
            End Get
            Set(ByVal value As Boolean)
                _screenUpdating = value
                NotifyChanged()
            End Set
        End Property

        ' Excel gives its window's bounds in points.
        Public ReadOnly Property Top As Double
            Get
                Return ToPoints(Window.Top, False)
            End Get
        End Property

        Public ReadOnly Property Left As Double
            Get
                Return ToPoints(Window.Left, True)
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return ToPoints(Window.Width, True)
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return ToPoints(Window.Height, False)
            End Get
        End Property

        Private Function ToPoints(ByVal pixels As Integer, ByVal horizontal As Boolean) As Double
            Using g As Graphics = Window.CreateGraphics()
                Return pixels * 72 / If(horizontal, g.DpiX, g.DpiY)
            End Using
        End Function

        '''<summary>A reference in A1 style, a cell or a block, that is neither a name nor a
        ''' function; or a string, which holds none.</summary>
        Friend Shared ReadOnly A1Reference As New Regex("""[^""]*""|(?<![\w.$])\$?[A-Z]{1,3}\$?\d+(?::\$?[A-Z]{1,3}\$?\d+)?(?![\w(!])", RegexOptions.IgnoreCase)
        Private Shared ReadOnly A1Cell As New Regex("(\$?)([A-Z]{1,3})(\$?)(\d+)", RegexOptions.IgnoreCase)
        Private Shared ReadOnly R1C1Reference As New Regex("""[^""]*""|(?<![\w.$])R(\d+)C(\d+)(?![\w(!\[])", RegexOptions.IgnoreCase)

        '''<summary>Converts the references of a formula between A1 and absolute R1C1. ToAbsolute
        ''' is 1 for absolute, 2 for an absolute row only, 3 for an absolute column only, 4 for
        ''' relative; without it each reference keeps its kind.</summary>
        Public Function ConvertFormula(ByVal Formula As Object, ByVal FromReferenceStyle As XlReferenceStyle, Optional ByVal ToReferenceStyle As Object = Nothing, Optional ByVal ToAbsolute As Object = Nothing) As Object
            Dim rowAbsolute = Function(original As Boolean) If(ToAbsolute Is Nothing, original, CInt(ToAbsolute) = 1 OrElse CInt(ToAbsolute) = 2)
            Dim columnAbsolute = Function(original As Boolean) If(ToAbsolute Is Nothing, original, CInt(ToAbsolute) = 1 OrElse CInt(ToAbsolute) = 3)
            If FromReferenceStyle = XlReferenceStyle.xlA1 AndAlso CInt(ToReferenceStyle) = XlReferenceStyle.xlR1C1 Then
                Return A1Reference.Replace(CStr(Formula), Function(reference) If(reference.Value.StartsWith(""""), reference.Value, A1Cell.Replace(reference.Value,
                    Function(m)
                        ' A reference that would come out relative throws in this stub. Excel
                        ' instead writes it in relative R1C1 form against the RelativeTo cell.
                        If Not (rowAbsolute(m.Groups(3).Value = "$") AndAlso columnAbsolute(m.Groups(1).Value = "$")) Then Throw New NotImplementedException("relative R1C1 references")
                        Return "R" & m.Groups(4).Value & "C" & XLHelper.GetColumnNumberFromLetter(m.Groups(2).Value)
                    End Function)))
            ElseIf FromReferenceStyle = XlReferenceStyle.xlR1C1 AndAlso CInt(ToReferenceStyle) = XlReferenceStyle.xlA1 Then
                Return R1C1Reference.Replace(CStr(Formula), Function(m) If(m.Value.StartsWith(""""), m.Value,
                    If(columnAbsolute(True), "$", "") & XLHelper.GetColumnLetterFromNumber(CInt(m.Groups(2).Value)) & If(rowAbsolute(True), "$", "") & m.Groups(1).Value))
            End If
            ' Converting within one reference style throws in this stub. Excel accepts a missing
            ' or equal ToReferenceStyle and only changes how absolute each reference is.
            Throw New NotImplementedException("conversion within one reference style")
        End Function

        ''' <summary>Opens the workbook at path, or a new blank one when path is Nothing.</summary>
        Friend Function Open(ByVal path As String) As Workbook
            Dim book As XLWorkbook
            If path Is Nothing Then
                book = New XLWorkbook()
                book.AddWorksheet("Sheet1")
            Else
                book = New XLWorkbook(path)
            End If
            ActiveWorkbook = New Workbook(Me, book)
            Return ActiveWorkbook
        End Function

        Friend Sub OnWorkbookActivate(ByVal wb As Workbook)
            RaiseEvent WorkbookActivate(wb)
        End Sub

        Friend Sub OnWorkbookDeactivate(ByVal wb As Workbook)
            RaiseEvent WorkbookDeactivate(wb)
        End Sub

        Friend Sub NotifyChanged()
            If ScreenUpdating Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class Workbook
        Friend Sub New(ByVal app As Application, ByVal book As XLWorkbook)
            Me.Application = app
            ActiveSheet = New Worksheet(Me, If(book.Worksheets.FirstOrDefault(Function(s) s.TabActive), book.Worksheet(1)))
        End Sub

        Public ReadOnly Property Application As Application
        Public Property ActiveSheet As Worksheet
    End Class

    Public Class Worksheet
        Public Event SelectionChange(ByVal Target As Range)

        ''' <summary>Tells the host that the selection moved off the cells, onto a shape.</summary>
        Friend Event ShapeSelected As EventHandler

        Friend ReadOnly Sheet As IXLWorksheet

        Friend Sub New(ByVal book As Workbook, ByVal sheet As IXLWorksheet)
            Parent = book
            Me.Sheet = sheet
        End Sub

        Public ReadOnly Property Parent As Workbook
        Public ReadOnly Property CustomProperties As New CustomProperties
        Public ReadOnly Property Shapes As New Shapes(Me)

        Public ReadOnly Property Application As Application
            Get
                Return Parent.Application
            End Get
        End Property

        ''' <summary>An A1 address of a cell or a block, which Excel would accept.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object) As Range
            Get
                Dim address As String = CStr(Cell1)
                ' Only A1 cell and block addresses are accepted in this stub. Excel also resolves
                ' defined names, and it takes a second corner cell as Cell2.
                If Not (XLHelper.IsValidA1Address(address) OrElse XLHelper.IsValidRangeAddress(address)) Then
                    Throw New System.Runtime.InteropServices.COMException("Exception from HRESULT: 0x800A03EC")
                End If
                Return New Range(Me, Sheet.Range(address).Cells())
            End Get
        End Property

        Public Sub Calculate()
            Sheet.RecalculateAllFormulas()
            Application.NotifyChanged()
        End Sub

        Friend Sub OnSelectionChange(ByVal target As Range)
            RaiseEvent SelectionChange(target)
        End Sub

        Friend Sub OnShapeSelected()
            RaiseEvent ShapeSelected(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A set of cells of one worksheet, row by row.</summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly cells As List(Of IXLCell)

        Friend Sub New(ByVal sheet As Worksheet, ByVal cells As IEnumerable(Of IXLCell))
            Worksheet = sheet
            Me.cells = cells.ToList()
        End Sub

        Public ReadOnly Property Worksheet As Worksheet

        Public ReadOnly Property Application As Application
            Get
                Return Worksheet.Application
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return cells.Count
            End Get
        End Property

        Public ReadOnly Property Address(Optional ByVal RowAbsolute As Boolean = True, Optional ByVal ColumnAbsolute As Boolean = True, Optional ByVal ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
            Get
                ' R1C1 addresses throw in this stub, whereas Excel returns them.
                If ReferenceStyle <> XlReferenceStyle.xlA1 Then Throw New NotImplementedException("R1C1 addresses")
                Dim a1 = Function(c As IXLCell) If(ColumnAbsolute, "$", "") & c.Address.ColumnLetter & If(RowAbsolute, "$", "") & c.Address.RowNumber
                ' The address spans the first to the last cell as one block. For scattered cells,
                ' such as those Precedents can return, this differs from Excel, which lists each
                ' area separated by commas.
                Return If(Count = 1, a1(cells(0)), a1(cells(0)) & ":" & a1(cells(Count - 1)))
            End Get
        End Property

        ''' <summary>The cell's value: Nothing when empty, else a Double, String, Boolean or Date.
        ''' An error value is its text, such as "#DIV/0!".</summary>
        Public ReadOnly Property Value As Object
            Get
                Dim v As XLCellValue = SingleCell.Value
                Select Case v.Type
                    Case XLDataType.Blank : Return Nothing
                    Case XLDataType.Number : Return v.GetNumber()
                    Case XLDataType.Boolean : Return v.GetBoolean()
                    Case XLDataType.DateTime : Return v.GetDateTime()
                    ' An error value comes back as its text in this stub, unlike Excel, which
                    ' returns it as an Integer error code.
                    Case Else : Return v.ToString()
                End Select
            End Get
        End Property

        ''' <summary>"=..." for a formula, else the constant as text. Setting "=..." sets a formula;
        ''' other text sets a constant, a number where it reads as one.</summary>
        Public Property Formula As Object
            Get
                Dim cell = SingleCell
                Return If(cell.HasFormula, "=" & cell.FormulaA1, cell.Value.ToString())
            End Get
            Set(ByVal value As Object)
                Dim text As String = CStr(value)
                Dim number As Double
                Dim cell = SingleCell
                If text.StartsWith("=") Then
                    cell.FormulaA1 = text
                ElseIf text = "" Then
                    cell.Value = Blank.Value
                ElseIf Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, number) Then
                    cell.Value = number
                Else
                    cell.Value = text
                End If
                Application.NotifyChanged()
            End Set
        End Property

        Public ReadOnly Property HasArray As Boolean
            Get
                Return SingleCell.HasArrayFormula
            End Get
        End Property

        '''<summary>Every cell of this sheet that the formulas reach, directly or through other
        ''' formulas, with each cell of a referenced block. Excel throws where there is none.</summary>
        Public ReadOnly Property Precedents As Range
            Get
                Dim found As New Dictionary(Of String, IXLCell)
                Dim pending As New Queue(Of IXLCell)(cells)
                While pending.Count > 0
                    Dim cell = pending.Dequeue()
                    If Not cell.HasFormula Then Continue While
                    Dim formula = cell.FormulaA1
                    For Each reference As Match In Application.A1Reference.Matches(formula)
                        ' Strings hold no reference, and Excel leaves out those on other sheets.
                        If reference.Value.StartsWith("""") OrElse (reference.Index > 0 AndAlso formula(reference.Index - 1) = "!"c) Then Continue For
                        For Each precedent In Worksheet.Sheet.Range(reference.Value).Cells()
                            Dim key = precedent.Address.ToStringRelative()
                            If found.ContainsKey(key) Then Continue For
                            found.Add(key, precedent)
                            pending.Enqueue(precedent)
                        Next
                    Next
                End While
                If found.Count = 0 Then Throw New System.Runtime.InteropServices.COMException("No cells were found.")
                Return New Range(Worksheet, found.Values.OrderBy(Function(c) c.Address.RowNumber).ThenBy(Function(c) c.Address.ColumnNumber))
            End Get
        End Property

        Public ReadOnly Property HasFormula As Boolean
            Get
                Return SingleCell.HasFormula
            End Get
        End Property

        Private ReadOnly Property SingleCell As IXLCell
            Get
                ' Value, Formula and HasFormula throw on a block of more than one cell in this
                ' stub. Excel returns an array of values or formulas, and for HasFormula gives
                ' Null when the cells differ.
                If Count <> 1 Then Throw New NotImplementedException("only single cells")
                Return cells(0)
            End Get
        End Property

        ''' <summary>Each cell as a Range of its own.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return cells.Select(Function(c) New Range(Worksheet, {c})).GetEnumerator()
        End Function
    End Class

    '''<summary>The worksheet functions that the add-in calls through Excel.</summary>
    Public Class WorksheetFunction
        Public Function NormInv(ByVal Arg1 As Double, ByVal Arg2 As Double, ByVal Arg3 As Double) As Double
            Return MathNet.Numerics.Distributions.Normal.InvCDF(Arg2, Arg3, Arg1)
        End Function

        Public Function NormDist(ByVal Arg1 As Double, ByVal Arg2 As Double, ByVal Arg3 As Double, ByVal Arg4 As Boolean) As Double
            Return If(Arg4, MathNet.Numerics.Distributions.Normal.CDF(Arg2, Arg3, Arg1), MathNet.Numerics.Distributions.Normal.PDF(Arg2, Arg3, Arg1))
        End Function
    End Class

    Public Class CustomProperties
        Private ReadOnly items As New List(Of CustomProperty)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ''' <summary>The property at a 1-based index.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CustomProperty
            Get
                Return items(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(ByVal Name As String, ByVal Value As Object) As CustomProperty
            Dim prop As New CustomProperty With {.Name = Name, .Value = Value}
            items.Add(prop)
            Return prop
        End Function
    End Class

    Public Class CustomProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class Shapes
        Private ReadOnly sheet As Worksheet
        Friend ReadOnly Items As New List(Of Shape)

        Friend Sub New(ByVal sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        Public Function AddLine(ByVal BeginX As Single, ByVal BeginY As Single, ByVal EndX As Single, ByVal EndY As Single) As Shape
            ' The begin and end points are ignored, so the shape has no position or size. Excel
            ' draws the line between those points.
            Dim line As New Shape(sheet)
            Items.Add(line)
            Return line
        End Function
    End Class

    Public Class Shape
        Private ReadOnly sheet As Worksheet

        Friend Sub New(ByVal sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        Public Sub [Select]()
            sheet.OnShapeSelected()
        End Sub

        Public Sub Delete()
            sheet.Shapes.Items.Remove(Me)
        End Sub
    End Class

    Public Class CommandBars
        Private ReadOnly bars As New Dictionary(Of String, CommandBar) From {{"Ribbon", New CommandBar}}

        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                ' Only the bar named "Ribbon" exists in this stub, and any other name throws
                ' KeyNotFoundException. Excel holds its other command bars too.
                Return bars(CStr(Index))
            End Get
        End Property
    End Class

    Public Class CommandBar
        ''' <summary>In pixels; the host sets it to its ribbon's height.</summary>
        Public Property Height As Integer
    End Class
End Namespace
