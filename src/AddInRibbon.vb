''' <summary>
''' Ribbon click handlers: each run button opens a new modeless RunMC form with a different radio
''' option preselected, while About shows a modal AboutBox.
''' </summary>
Public Class AddInRibbon

    Private Sub Ribbon_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    Private Sub ClassicMC_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ClassicMC.Click
        Dim frm As RunMC = New RunMC
        frm.ClassicMCRadio.Checked = True
        frm.Show()
    End Sub

    Private Sub FastMC_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles FastMC.Click
        Dim frm As RunMC = New RunMC
        frm.FastMCRadio.Checked = True
        frm.Show()
    End Sub

    Private Sub About_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles About.Click
        Dim frm As AboutBox = New AboutBox
        ' ShowDialog blocks until the box is dismissed, and a form closed after being shown
        ' modally is only hidden, so it is disposed explicitly.
        frm.ShowDialog()
        frm.Close()
        frm.Dispose()

    End Sub
End Class
