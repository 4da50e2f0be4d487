''' <summary>
''' Shows a result string in a dialog with all its text selected, and lets the user close it or copy
''' the text and close. It adds a vertical scrollbar when the text has several lines, and centres
''' itself over the host application's window on load.
''' </summary>
Public Class MCresult
    Public Sub New(ByVal result As String)
        InitializeComponent()

        ResultBox.Text = result
        ResultBox.SelectAll()
    End Sub

    Private Sub OKBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKBtn.Click
        ' Closing a modal dialog hides it, and under Mono it also enables the other forms again.
        Me.Close()
    End Sub

    Private Sub CopyCloseBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyCloseBtn.Click
        ' Copy takes only the current selection, so it copies the whole result unless the user
        ' changed the selection made in the constructor.
        ResultBox.Copy()
        Me.Close()
    End Sub

    Private Sub ResultBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResultBox.TextChanged
        If ResultBox.Text.Contains(vbLf) Then
            ResultBox.ScrollBars = ScrollBars.Vertical
        End If
    End Sub

    Private Sub MCresult_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim g As Graphics = Me.CreateGraphics()
        ' The host window is measured in points (72 per inch), so DPI/72 converts to pixels; at 96
        ' DPI the factor is about 1.333.
        Dim xmag As Double = g.DpiX / 72.0F
        Dim ymag As Double = g.DpiY / 72.0F
        g.Dispose()
        g = Nothing

        With Globals.ThisAddIn.Application
            ' Adding the ribbon's height centres the dialog in the area below the ribbon.
            Dim top As Integer = .Top * ymag + .CommandBars("Ribbon").Height
            Dim bottom As Integer = (.Top + .Height) * ymag
            Dim left As Integer = .Left * xmag
            Dim right As Integer = (.Left + .Width) * xmag
            ' The dialog is placed half the leftover width in from the left edge.
            Me.Left = left + (right - left - Me.Width) \ 2
            Me.Top = top + (bottom - top - Me.Height) \ 2
        End With
    End Sub
End Class
