' A dialog that collects an input cell, an optional output cell and a simulation count, then runs
' a Monte-Carlo evaluation on the active sheet and either writes the result into the output cell
' or shows it in a result dialog. While either cell box has focus, the worksheet's SelectionChange
' event fills that box with the address of the clicked cell. The handler is attached on GotFocus
' and detached on Leave. Load restores earlier choices from the sheet's custom properties, and OK
' saves them back before placing the result. A zero-length line shape is added on load and deleted
' when the form is disposed.
Imports Excel = Microsoft.Office.Interop.Excel

Public Class RunMC
    ''' <summary>
    ''' Set in Load only when the active sheet is a worksheet, so it can still be Nothing when the
    ''' form is disposed.
    ''' </summary>
    Private shape As Excel.Shape = Nothing

    Public Sub New()
        InitializeComponent()
        ' Both cell boxes share the same focus handlers, and OnSelectionChange tells them apart by
        ' ActiveControl.
        AddHandler OutputCellBox.Leave, AddressOf PickCellBox_Leave
        AddHandler OutputCellBox.GotFocus, AddressOf PickCellBox_GotFocus
        AddHandler InputCellBox.Leave, AddressOf PickCellBox_Leave
        AddHandler InputCellBox.GotFocus, AddressOf PickCellBox_GotFocus
    End Sub


    Private Sub PickCellBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Focus comes back without a Leave when the form is activated again, so the handler is
        ' removed first to join it only once.
        Dim sheet As Excel.Worksheet = Globals.ThisAddIn.Application.ActiveSheet
        RemoveHandler sheet.SelectionChange, AddressOf OnSelectionChange
        AddHandler sheet.SelectionChange, AddressOf OnSelectionChange
    End Sub

    Private Sub PickCellBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sheet As Excel.Worksheet = Globals.ThisAddIn.Application.ActiveSheet
        ' Drops the subscription that GotFocus added on the sheet that is active at this moment.
        RemoveHandler sheet.SelectionChange, AddressOf OnSelectionChange
    End Sub

    ''' <summary>
    ''' A multi-cell selection clears the box and beeps. A single cell gives a relative A1 address,
    ''' for example "B3" rather than "$B$3", because both absolute flags are False.
    ''' </summary>
    Private Sub OnSelectionChange(ByVal target As Excel.Range)
        Dim adr As String
        If target.Count > 1 Then
            adr = ""
            Beep()
        Else
            adr = target.Address(False, False, Excel.XlReferenceStyle.xlA1)
        End If
        If Me.ActiveControl Is InputCellBox Then
            InputCellBox.Text = adr
            ' Brings the dialog back to the front after the click in Excel, so typing continues in
            ' the box.
            Me.Activate()
        ElseIf Me.ActiveControl Is OutputCellBox Then
            OutputCellBox.Text = adr
            Me.Activate()
        End If
    End Sub


    Private Sub RunMC_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If shape IsNot Nothing Then shape.Delete()
    End Sub


    Private Sub RunMC_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Initial form positioning and setup

        Dim xfac, yfac As Double
        Dim top, bottom, right, left As Integer
        Dim gr As Graphics = Me.CreateGraphics
        ' Excel reports window position in points, and dividing DPI by 72 gives pixels per point.
        ' At 96 DPI the factor is about 1.333, so a Left of 300 points becomes 400 pixels.
        xfac = gr.DpiX / 72
        yfac = gr.DpiY / 72
        gr.Dispose()
        gr = Nothing
        With Globals.ThisAddIn.Application
            ' Pushes the top edge below the ribbon, so the centring uses only the area under it.
            top = CInt(.Top * yfac + .CommandBars("Ribbon").Height)
            bottom = CInt((.Top + .Height) * yfac)
            left = CInt(.Left * xfac)
            right = CInt((.Left + .Width) * xfac)
        End With
        ' Centres the form with integer division, for example left 0, right 1000 and width 400
        ' give Left 300.
        Me.Left = left + (right - left - Me.Width) \ 2
        Me.Top = top + (bottom - top - Me.Height) \ 2

        'Read current values, if any
        Dim custprops As Excel.CustomProperties = Globals.ThisAddIn.Application.ActiveSheet.CustomProperties
        ' The InputCell property alone decides whether all three saved values are read.
        If IsNothing(PrivateUtilities.GetItem(custprops, "FastMC:InputCell")) Then
            InputCellBox.Text = ""
            OutputCellBox.Text = ""
            NumSimBox.Text = "1,000"
        Else
            ' The values were stored with a leading "=" in OKBtn_Click, and Substring(1) removes
            ' it, so "=B3" becomes "B3".
            InputCellBox.Text = PrivateUtilities.GetItem(custprops, "FastMC:InputCell").Value.ToString.Substring(1)
            OutputCellBox.Text = PrivateUtilities.GetItem(custprops, "FastMC:OutputCell").Value.ToString.Substring(1)
            NumSimBox.Text = PrivateUtilities.GetItem(custprops, "FastMC:NumSim").Value.ToString.Substring(1)
        End If
        custprops = Nothing
        InputCellBox.Select()

        If TypeOf Globals.ThisAddIn.Application.ActiveSheet Is Excel.Worksheet Then
            ' Selecting a zero-length line moves the sheet's selection off the cells, so clicking
            ' any cell, even the one that was active, changes the selection.
            Me.shape = Globals.ThisAddIn.Application.ActiveSheet.Shapes.AddLine(0, 0, 0, 0)
            shape.Select()
        End If
    End Sub

    Private Sub PickCellBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OutputCellBox.Validating, InputCellBox.Validating
        Dim r As Excel.Range
        Dim addr As String = DirectCast(sender, TextBox).Text
        ' Empty text passes here; OKBtn_Click reports a missing input cell and lets an empty
        ' output cell send the result to a dialog.
        If addr = "" Then
        Else
            r = Nothing
            Try
                ' Range throws on text that is not a reference, and cancelling keeps focus in the
                ' box.
                r = CType(Globals.ThisAddIn.Application.ActiveSheet, Excel.Worksheet).Range(addr)
            Catch ex As Exception
                DirectCast(sender, TextBox).SelectAll()
                MsgBox("Invalid cell reference")
                e.Cancel = True
                Exit Sub
            End Try
            ' Ranges such as "A1:B2" parse fine but are rejected here.
            If r.Count > 1 Then
                MsgBox("Single cell reference required")
                e.Cancel = True
                Exit Sub
            End If
        End If
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' &H10 is WM_CLOSE. Turning off validation on every control lets the window close even
        ' while a box holds text that would cancel its Validating.
        If m.Msg = &H10 Then
            For Each ctrl As Control In Me.Controls
                ctrl.CausesValidation = False
            Next ctrl
        End If
        MyBase.WndProc(m)
    End Sub

    Private Sub NumSimBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles NumSimBox.Enter
        ' Drop the thousands separators for editing, so "1,000" becomes "1000". Under Mono the box
        ' is entered again after its Validating cancelled, so it may hold text that is no number or
        ' one too large for an Integer.
        If IsNumeric(NumSimBox.Text) AndAlso Math.Abs(CDbl(NumSimBox.Text)) <= Integer.MaxValue Then NumSimBox.Text = CInt(NumSimBox.Text).ToString
        NumSimBox.SelectAll()
    End Sub

    Private Sub NumSimBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles NumSimBox.Validating
        If NumSimBox.Text = "" Then
            Return
        End If
        ' The order of the checks matters: IsNumeric guards CDbl, and the magnitude check guards
        ' CInt against overflow. Zero or negative values such as "-5" are rejected.
        If (Not IsNumeric(NumSimBox.Text) OrElse Math.Abs(CDbl(NumSimBox.Text)) > Integer.MaxValue OrElse CInt(NumSimBox.Text) <= 0) Then
            MsgBox("Positive number required")
            NumSimBox.SelectAll()
            e.Cancel = True
            Return
        End If
    End Sub

    Private Sub NumSimBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles NumSimBox.Validated
        ' Runs only after Validating did not cancel, so the text is a valid positive number. For
        ' example, "1000" becomes "1,000".
        If NumSimBox.Text <> "" Then NumSimBox.Text = FormatNumber(NumSimBox.Text, 0, , , TriState.True)
    End Sub


    Private Sub OKBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKBtn.Click
        'Get and validate the simulated variable
        Dim CellOut As String = OutputCellBox.Text
        Dim CellIn As Excel.Range
        Dim NumSim As Integer
        If (InputCellBox.Text = "") Or (NumSimBox.Text = "") Then
            MsgBox("Please enter an input cell and a required number of simulations")
            Return
        End If
        CellIn = CType(Globals.ThisAddIn.Application.ActiveSheet, Excel.Worksheet).Range(InputCellBox.Text)
        'Get and validate the number of simulations
        NumSim = CInt(NumSimBox.Text)
        ' AndAlso skips the prompt for 100,000 or fewer.
        If NumSim > 100000 AndAlso MsgBox("You requested over 100,000 simulations.  Continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
            Return
        End If
        'Execute! Put the result in the cell.

        Dim ResultS As Object
        Try
            If FastMCRadio.Checked Then
                ResultS = MC.FastMC(CellIn, NumSim)
            Else
                ResultS = MC.ClassicMC(CellIn, NumSim)
            End If
        Catch Ex As MC.MCException
            ' Monte-Carlo errors become the result text and still go to the chosen output cell.
            ResultS = "An error occurred during Monte-Carlo evaluation:" + vbCrLf + Ex.Message
        Catch Ex2 As Exception
            ResultS = "An unhandled exception occurred:" + vbCrLf + Ex2.Message
            ' Clearing CellOut sends other failures to the result dialog instead of the sheet.
            CellOut = ""
        End Try
        Me.Hide()


        Dim custprops As Excel.CustomProperties = CellIn.Worksheet.CustomProperties
        ' Saves the settings with a leading "=", which Load strips on the next opening.
        If Not IsNothing(PrivateUtilities.GetItem(custprops, "FastMC:InputCell")) Then
            PrivateUtilities.GetItem(custprops, "FastMC:InputCell").Value = "=" + InputCellBox.Text
            PrivateUtilities.GetItem(custprops, "FastMC:OutputCell").Value = "=" + OutputCellBox.Text
            PrivateUtilities.GetItem(custprops, "FastMC:NumSim").Value = "=" + NumSimBox.Text
        Else
            custprops.Add("FastMC:InputCell", "=" + InputCellBox.Text)
            custprops.Add("FastMC:OutputCell", "=" + OutputCellBox.Text)
            custprops.Add("FastMC:NumSim", "=" + NumSimBox.Text)
        End If
        custprops = Nothing

        If CellOut = "" Then
            Dim res As New MCresult(ResultS.ToString)
            res.ShowDialog()
            res.Close()
            res.Dispose()
        Else
            ' The result text is assigned as the cell's formula on the active sheet.
            Dim r As Excel.Range = CType(Globals.ThisAddIn.Application.ActiveSheet, Excel.Worksheet).Range(CellOut)
            r.Formula = ResultS.ToString
        End If
        Me.Close()
    End Sub


End Class
