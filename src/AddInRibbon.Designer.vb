Partial Class AddInRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FastMCTab = Me.Factory.CreateRibbonTab
        Me.FastMCGroup = Me.Factory.CreateRibbonGroup
        Me.ClassicMC = Me.Factory.CreateRibbonButton
        Me.FastMC = Me.Factory.CreateRibbonButton
        Me.About = Me.Factory.CreateRibbonButton
        Me.FastMCTab.SuspendLayout()
        Me.FastMCGroup.SuspendLayout()
        '
        'FastMCTab
        '
        Me.FastMCTab.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.FastMCTab.Groups.Add(Me.FastMCGroup)
        Me.FastMCTab.Label = "TabAddIns"
        Me.FastMCTab.Name = "FastMCTab"
        '
        'FastMCGroup
        '
        Me.FastMCGroup.Items.Add(Me.ClassicMC)
        Me.FastMCGroup.Items.Add(Me.FastMC)
        Me.FastMCGroup.Items.Add(Me.About)
        Me.FastMCGroup.Label = "FastMC AddIn"
        Me.FastMCGroup.Name = "FastMCGroup"
        '
        'ClassicMC
        '
        Me.ClassicMC.Label = "ClassicMC"
        Me.ClassicMC.Name = "ClassicMC"
        '
        'FastMC
        '
        Me.FastMC.Label = "FastMC"
        Me.FastMC.Name = "FastMC"
        '
        'About
        '
        Me.About.Label = "About..."
        Me.About.Name = "About"
        '
        'AddInRibbon
        '
        Me.Name = "AddInRibbon"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.FastMCTab)
        Me.FastMCTab.ResumeLayout(False)
        Me.FastMCTab.PerformLayout()
        Me.FastMCGroup.ResumeLayout(False)
        Me.FastMCGroup.PerformLayout()

    End Sub

    Friend WithEvents FastMCTab As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents FastMCGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ClassicMC As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents FastMC As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents About As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class

<System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0")> _
<System.Diagnostics.DebuggerNonUserCode()> _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property AddInRibbon() As AddInRibbon
        Get
            Return Me.GetRibbon(Of AddInRibbon)()
        End Get
    End Property

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
