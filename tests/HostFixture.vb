''' <summary>
''' Starts the host once per test run, on a UI thread of its own, with the add-in loaded from its
''' assembly and a blank workbook: Globals is write-once, so the add-in loads only once.
''' </summary>
Public Class HostFixture
    Friend Window As ExcelHost.HostWindow

    Public Sub New()
        Dim started As New Threading.ManualResetEventSlim
        Dim ui As New Threading.Thread(
            Sub()
                Window = ExcelHost.Session.Start(GetType(ThisAddIn).Assembly, Nothing)
                started.Set()
                Application.Run(Window)
            End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        If Not started.Wait(30000) Then Throw New TimeoutException("the host did not start")
    End Sub

    Friend ReadOnly Property Sheet As Excel.Worksheet
        Get
            Return CType(Window.App.ActiveSheet, Excel.Worksheet)
        End Get
    End Property

    ''' <summary>Runs f on the UI thread and waits for it.</summary>
    Friend Function Ui(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Window.Invoke(f), T)
    End Function

    Friend Sub Ui(ByVal a As Action)
        Window.Invoke(a)
    End Sub

    ''' <summary>Starts a on the UI thread without waiting, for what opens a modal window.</summary>
    Friend Sub Post(ByVal a As Action)
        Window.BeginInvoke(a)
    End Sub

    ''' <summary>Waits for an open form that fits.</summary>
    Friend Function WaitFor(Of T As Form)(Optional ByVal fits As Func(Of T, Boolean) = Nothing) As T
        Dim deadline = Date.Now.AddSeconds(60)
        Do
            Dim found = Ui(Function() Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible AndAlso (fits Is Nothing OrElse fits(f))))
            If found IsNot Nothing Then Return found
            If Date.Now > deadline Then Throw New TimeoutException("no " & GetType(T).Name & " opened")
            Threading.Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>Waits for a message box, answers it with the button of that text and returns
    ''' its message.</summary>
    Friend Function Answer(Optional ByVal button As String = "OK") As String
        Dim box = WaitFor(Of Form)(Function(f) f.GetType().Name = "MessageBoxForm")
        Return Ui(Function()
                      Dim text = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                      box.Controls.OfType(Of Button).First(Function(b) b.Text = button).PerformClick()
                      Return text
                  End Function)
    End Function

    Friend Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return Ui(Function() CType(parent.Controls.Find(name, True).Single(), T))
    End Function

    ''' <summary>Opens RunMC with a ribbon button.</summary>
    Friend Function Open(ByVal ribbonButton As String) As RunMC
        Dim before = Ui(Function() Application.OpenForms.OfType(Of RunMC).ToList())
        Click(ribbonButton)
        Return WaitFor(Of RunMC)(Function(f) Not before.Contains(f))
    End Function

    Friend Sub Fill(ByVal dialog As RunMC, ByVal input As String, ByVal output As String, ByVal count As String)
        Ui(Sub()
               Find(Of TextBox)(dialog, "InputCellBox").Text = input
               Find(Of TextBox)(dialog, "OutputCellBox").Text = output
               Find(Of TextBox)(dialog, "NumSimBox").Text = count
           End Sub)
    End Sub

    ''' <summary>Runs a simulation from the ribbon button of its method, with an output cell, and
    ''' gives what the output cell then holds.</summary>
    Friend Function Simulate(ByVal method As String, ByVal input As String, ByVal output As String, ByVal count As String) As Object
        Dim dialog = Open(method)
        Assert.True(Find(Of RadioButton)(dialog, method & "Radio").Checked)
        Fill(dialog, input, output, count)
        Run(dialog)
        WaitClosed(dialog)
        Return Value(output)
    End Function

    ''' <summary>Presses Run, which may open a modal window.</summary>
    Friend Sub Run(ByVal dialog As RunMC)
        Dim button = Find(Of Button)(dialog, "OKBtn")
        Post(Sub() button.PerformClick())
    End Sub

    ''' <summary>Presses Cancel and waits until the dialog is gone.</summary>
    Friend Sub Cancel(ByVal dialog As RunMC)
        Ui(Sub() Find(Of Button)(dialog, "CancelBtn").PerformClick())
        WaitClosed(dialog)
    End Sub

    Friend Sub WaitClosed(ByVal dialog As Form)
        Dim deadline = Date.Now.AddSeconds(60)
        While Not Ui(Function() dialog.IsDisposed)
            If Date.Now > deadline Then Throw New TimeoutException(dialog.Name & " stayed open")
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>Sets cells' formulas: address, formula, address, formula...</summary>
    Friend Sub SetCells(ByVal ParamArray cells() As String)
        Ui(Sub()
               For i = 0 To cells.Length - 1 Step 2
                   Sheet.Range(cells(i)).Formula = cells(i + 1)
               Next
           End Sub)
    End Sub

    Friend Function Value(ByVal address As String) As Object
        Return Ui(Function() Sheet.Range(address).Value)
    End Function

    ''' <summary>Clicks a ribbon button in the host's window.</summary>
    Friend Sub Click(ByVal ribbonButton As String)
        Dim button = Find(Of Button)(Window, ribbonButton)
        Post(Sub() button.PerformClick())
    End Sub
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
