''' <summary>
''' Runs the ClassicMC dialog end to end on the shared host's blank sheet. Cells are set, the dialog
''' is opened from the ribbon, filled and run, and then the output cell, clipboard or message box is
''' read back. Because the fixture is shared, each test uses its own cells. Dialog actions that may
''' open a modal window are posted, and the test then waits for that window or for the dialog to be
''' disposed.
''' </summary>
<Collection("Host")>
Public Class ClassicMCTests
    Private ReadOnly host As HostFixture

    Public Sub New(ByVal host As HostFixture)
        Me.host = host
    End Sub

    <Fact>
    Public Sub ClassicMCWritesTheMeanIntoTheOutputCell()
        host.SetCells("A1", "3", "B1", "=A1*2", "D1", "=RAND()")
        ' B1 is always 3 * 2, so every draw is 6 and the mean is exactly 6.0. The count may carry
        ' a thousands separator.
        Assert.Equal(6.0, host.Simulate("ClassicMC", "B1", "C1", "1,000"))

        ' The mean of 2,000 draws of RAND() lies within 0.05 of 0.5, nearly eight standard errors.
        Assert.InRange(CDbl(host.Simulate("ClassicMC", "D1", "E1", "2000")), 0.45, 0.55)
    End Sub

    <Fact>
    Public Sub SettingsAreSavedOnTheSheetAndComeBack()
        host.SetCells("A1", "3", "B1", "=A1*2")
        host.Simulate("ClassicMC", "B1", "F1", "1,200")
        Dim shapes = host.Ui(Function() host.Sheet.Shapes.Items.Count)
        Dim dialog = host.Open("ClassicMC")
        ' Opening the dialog adds one shape to the sheet, and cancelling removes it again.
        ' Meanwhile the boxes come back filled with the previous run's cell addresses and its
        ' count as typed.
        Assert.Equal(shapes + 1, host.Ui(Function() host.Sheet.Shapes.Items.Count))
        Assert.Equal("B1", host.Find(Of TextBox)(dialog, "InputCellBox").Text)
        Assert.Equal("F1", host.Find(Of TextBox)(dialog, "OutputCellBox").Text)
        Assert.Equal("1,200", host.Find(Of TextBox)(dialog, "NumSimBox").Text)
        host.Cancel(dialog)
        Assert.Equal(shapes, host.Ui(Function() host.Sheet.Shapes.Items.Count))
    End Sub

    <Fact>
    Public Sub NonNumericInputPutsTheMessageIntoTheOutputCell()
        host.SetCells("A2", "abc")
        Assert.Equal("An error occurred during Monte-Carlo evaluation:" & vbCrLf & "Input cell returned non-numeric value", host.Simulate("ClassicMC", "A2", "B2", "10"))
    End Sub

    <Fact>
    Public Sub EmptyOutputBoxShowsTheResultWindowWhoseCopyAndCloseCopiesIt()
        host.SetCells("A3", "7")
        Dim dialog = host.Open("ClassicMC")
        host.Fill(dialog, "A3", "", "10")
        host.Run(dialog)
        Dim result = host.WaitFor(Of MCresult)()
        Assert.Equal("7", host.Find(Of TextBox)(result, "ResultBox").Text)
        host.Ui(Sub() host.Find(Of Button)(result, "CopyCloseBtn").PerformClick())
        host.WaitClosed(dialog)
        Assert.Equal("7", host.Ui(Function() Clipboard.GetText()))
    End Sub

    <Fact>
    Public Sub MistakesInTheBoxesShowTheirMessages()
        Dim dialog = host.Open("ClassicMC")
        Dim input = host.Find(Of TextBox)(dialog, "InputCellBox")
        Dim count = host.Find(Of TextBox)(dialog, "NumSimBox")
        ' Typing happens while the box has focus. The focus change is posted, because leaving the
        ' box shows a modal message, which Answer then closes with OK and returns.
        Dim leave = Function(box As TextBox, text As String, [next] As TextBox)
                        host.Ui(Sub()
                                    dialog.ActiveControl = box
                                    box.Text = text
                                End Sub)
                        host.Post(Sub() dialog.ActiveControl = [next])
                        Return host.Answer()
                    End Function

        Assert.Equal("Invalid cell reference", leave(input, "foo", count))
        Assert.Equal("Single cell reference required", leave(input, "A1:B2", count))
        host.Ui(Sub() input.Text = "A1")
        Assert.Equal("Positive number required", leave(count, "abc", input))
        ' Zero is refused just like text, so the count must be above zero.
        Assert.Equal("Positive number required", leave(count, "0", input))

        host.Fill(dialog, "", "", "10")
        host.Run(dialog)
        Assert.Equal("Please enter an input cell and a required number of simulations", host.Answer())

        host.SetCells("A4", "1", "B4", "")
        host.Fill(dialog, "A4", "B4", "200000")
        host.Run(dialog)
        ' Answering Cancel to the over-100,000 question leaves the dialog open with the count
        ' unchanged. Cancelling the dialog afterwards leaves B4 empty, so nothing was written.
        Assert.Equal("You requested over 100,000 simulations.  Continue?", host.Answer("Cancel"))
        Assert.True(host.Ui(Function() dialog.Visible))
        Assert.Equal("200000", count.Text)

        host.Cancel(dialog)
        Assert.Null(host.Value("B4"))
    End Sub

    <Fact>
    Public Sub SelectingCellsWhileABoxHasFocusPutsTheAddressIntoIt()
        Dim dialog = host.Open("ClassicMC")
        Dim input = host.Find(Of TextBox)(dialog, "InputCellBox")
        Dim output = host.Find(Of TextBox)(dialog, "OutputCellBox")
        Dim grid = host.Window.Grid
        host.Ui(Sub() input.Focus())
        ' Grid indexes are zero-based, column first and then row, so column 2, row 4 is C5.
        host.Ui(Sub() grid.CurrentCell = grid(2, 4))
        Assert.Equal("C5", input.Text)
        ' As a shift-click does, which Mono's DataGridView has no public call for.
        Dim selectCell = GetType(DataGridView).GetMethod("SetSelectedCellCore", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Adding D5 makes a two-cell selection, which empties the focused box.
        host.Ui(Sub() selectCell.Invoke(grid, New Object() {3, 4, True}))
        Assert.Equal("", input.Text)
        host.Ui(Sub() output.Focus())
        ' Only the focused box takes the address: column 1, row 6 gives B7 in the output box.
        host.Ui(Sub() grid.CurrentCell = grid(1, 6))
        Assert.Equal("B7", output.Text)
        Assert.Equal("", input.Text)
        host.Cancel(dialog)
    End Sub
End Class
