''' <summary>
''' Drives the add-in's ribbon through the shared host, touching controls only inside host.Ui so the
''' work runs on the host's UI thread. The About click is posted and the box is then awaited,
''' because the click would otherwise block.
''' </summary>
<Collection("Host")>
Public Class AddInTests
    Private ReadOnly host As HostFixture

    Public Sub New(ByVal host As HostFixture)
        Me.host = host
    End Sub

    <Fact>
    Public Sub GroupShowsOnWorkbookActivateAndHidesOnDeactivate()
        ' The group is the ClassicMC button's grandparent. The workbook events are fired on the
        ' application directly.
        Dim group = host.Ui(Function() host.Find(Of Button)(host.Window, "ClassicMC").Parent.Parent)
        Dim book = host.Window.App.ActiveWorkbook
        Assert.True(host.Ui(Function() group.Visible))
        host.Ui(Sub() host.Window.App.OnWorkbookDeactivate(book))
        Assert.False(host.Ui(Function() group.Visible))
        host.Ui(Sub() host.Window.App.OnWorkbookActivate(book))
        Assert.True(host.Ui(Function() group.Visible))
    End Sub

    <Fact>
    Public Sub AboutShowsTitleAndDescription()
        host.Click("About")
        Dim about = host.WaitFor(Of AboutBox)()
        Assert.Equal("About FastMC", host.Ui(Function() about.Text))
        Assert.StartsWith("Monte-Carlo simulation", host.Find(Of TextBox)(about, "TextBoxDescription").Text)
        host.Ui(Sub() host.Find(Of Button)(about, "OKButton").PerformClick())
    End Sub
End Class
