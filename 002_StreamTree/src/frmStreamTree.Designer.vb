Partial Class frmStreamTree
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.tabsStreamTree = New System.Windows.Forms.TabControl
        Me.tabInput = New System.Windows.Forms.TabPage
        Me.rtbInput = New System.Windows.Forms.RichTextBox
        Me.tabOutput = New System.Windows.Forms.TabPage
        Me.rtbOutput = New System.Windows.Forms.RichTextBox
        Me.MainMenu = New System.Windows.Forms.MainMenu(Me.components)
        Me.MenuFile = New System.Windows.Forms.MenuItem
        Me.MenuOpenStreamTree = New System.Windows.Forms.MenuItem
        Me.MenuClose = New System.Windows.Forms.MenuItem
        Me.menuEdit = New System.Windows.Forms.MenuItem
        Me.menuCopy = New System.Windows.Forms.MenuItem
        Me.MenuTools = New System.Windows.Forms.MenuItem
        Me.MenuMakeStreamTreeFile = New System.Windows.Forms.MenuItem
        Me.MenuAnalysis = New System.Windows.Forms.MenuItem
        Me.menuSTREAMTREE_EstimateBranchLengths = New System.Windows.Forms.MenuItem
        Me.menuSTREAMTREE_MakeNJTree = New System.Windows.Forms.MenuItem
        Me.menuSTREAMTREE_NJ_CompareOBSVsFitted = New System.Windows.Forms.MenuItem
        Me.MenuHelp = New System.Windows.Forms.MenuItem
        Me.MenuAbout = New System.Windows.Forms.MenuItem
        Me.tabsStreamTree.SuspendLayout()
        Me.tabInput.SuspendLayout()
        Me.tabOutput.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabsStreamTree
        '
        Me.tabsStreamTree.Controls.Add(Me.tabInput)
        Me.tabsStreamTree.Controls.Add(Me.tabOutput)
        Me.tabsStreamTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabsStreamTree.Location = New System.Drawing.Point(20, 20)
        Me.tabsStreamTree.Name = "tabsStreamTree"
        Me.tabsStreamTree.SelectedIndex = 0
        Me.tabsStreamTree.Size = New System.Drawing.Size(552, 381)
        Me.tabsStreamTree.TabIndex = 0
        '
        'tabInput
        '
        Me.tabInput.Controls.Add(Me.rtbInput)
        Me.tabInput.Location = New System.Drawing.Point(4, 22)
        Me.tabInput.Name = "tabInput"
        Me.tabInput.Size = New System.Drawing.Size(544, 355)
        Me.tabInput.TabIndex = 0
        Me.tabInput.Text = "Input"
        '
        'rtbInput
        '
        Me.rtbInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbInput.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbInput.Location = New System.Drawing.Point(0, 0)
        Me.rtbInput.Name = "rtbInput"
        Me.rtbInput.Size = New System.Drawing.Size(544, 355)
        Me.rtbInput.TabIndex = 0
        Me.rtbInput.TabStop = False
        Me.rtbInput.Text = ""
        Me.rtbInput.WordWrap = False
        '
        'tabOutput
        '
        Me.tabOutput.Controls.Add(Me.rtbOutput)
        Me.tabOutput.Location = New System.Drawing.Point(4, 22)
        Me.tabOutput.Name = "tabOutput"
        Me.tabOutput.Size = New System.Drawing.Size(544, 355)
        Me.tabOutput.TabIndex = 1
        Me.tabOutput.Text = "Output"
        '
        'rtbOutput
        '
        Me.rtbOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbOutput.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbOutput.Location = New System.Drawing.Point(0, 0)
        Me.rtbOutput.Name = "rtbOutput"
        Me.rtbOutput.Size = New System.Drawing.Size(544, 355)
        Me.rtbOutput.TabIndex = 1
        Me.rtbOutput.Text = ""
        Me.rtbOutput.WordWrap = False
        '
        'MainMenu
        '
        Me.MainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuFile, Me.menuEdit, Me.MenuTools, Me.MenuAnalysis, Me.MenuHelp})
        '
        'MenuFile
        '
        Me.MenuFile.Index = 0
        Me.MenuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuOpenStreamTree, Me.MenuClose})
        Me.MenuFile.Text = "File"
        '
        'MenuOpenStreamTree
        '
        Me.MenuOpenStreamTree.Index = 0
        Me.MenuOpenStreamTree.Text = "Open StreamTree file"
        '
        'MenuClose
        '
        Me.MenuClose.Index = 1
        Me.MenuClose.Text = "Close"
        '
        'menuEdit
        '
        Me.menuEdit.Index = 1
        Me.menuEdit.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuCopy})
        Me.menuEdit.Text = "Edit"
        '
        'menuCopy
        '
        Me.menuCopy.Index = 0
        Me.menuCopy.Text = "Copy"
        '
        'MenuTools
        '
        Me.MenuTools.Index = 2
        Me.MenuTools.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuMakeStreamTreeFile})
        Me.MenuTools.Text = "Tools"
        '
        'MenuMakeStreamTreeFile
        '
        Me.MenuMakeStreamTreeFile.Index = 0
        Me.MenuMakeStreamTreeFile.Text = "Use GENEPOP file to help make a STREAMTREE file"
        '
        'MenuAnalysis
        '
        Me.MenuAnalysis.Index = 3
        Me.MenuAnalysis.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuSTREAMTREE_EstimateBranchLengths, Me.menuSTREAMTREE_MakeNJTree, Me.menuSTREAMTREE_NJ_CompareOBSVsFitted})
        Me.MenuAnalysis.Text = "Analysis"
        '
        'menuSTREAMTREE_EstimateBranchLengths
        '
        Me.menuSTREAMTREE_EstimateBranchLengths.Index = 0
        Me.menuSTREAMTREE_EstimateBranchLengths.Text = "Construct StreamTree"
        '
        'menuSTREAMTREE_MakeNJTree
        '
        Me.menuSTREAMTREE_MakeNJTree.Index = 1
        Me.menuSTREAMTREE_MakeNJTree.Text = "Construct NJ tree. Save results as TREEVIEW file"
        '
        'menuSTREAMTREE_NJ_CompareOBSVsFitted
        '
        Me.menuSTREAMTREE_NJ_CompareOBSVsFitted.Index = 2
        Me.menuSTREAMTREE_NJ_CompareOBSVsFitted.Text = "Construct NJ tree. Compare OBS vs FITTED genetic distances"
        '
        'MenuHelp
        '
        Me.MenuHelp.Index = 4
        Me.MenuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuAbout})
        Me.MenuHelp.Text = "Help"
        '
        'MenuAbout
        '
        Me.MenuAbout.Index = 0
        Me.MenuAbout.Text = "About"
        '
        'frmStreamTree
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(592, 421)
        Me.Controls.Add(Me.tabsStreamTree)
        Me.Menu = Me.MainMenu
        Me.Name = "frmStreamTree2"
        Me.Padding = New System.Windows.Forms.Padding(20)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Stream Tree"
        Me.tabsStreamTree.ResumeLayout(False)
        Me.tabInput.ResumeLayout(False)
        Me.tabOutput.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MenuFile As System.Windows.Forms.MenuItem
    Friend WithEvents MenuOpenStreamTree As System.Windows.Forms.MenuItem
    Friend WithEvents MenuTools As System.Windows.Forms.MenuItem
    Friend WithEvents MenuMakeStreamTreeFile As System.Windows.Forms.MenuItem
    Friend WithEvents MenuClose As System.Windows.Forms.MenuItem
    Friend WithEvents tabsStreamTree As System.Windows.Forms.TabControl
    Friend WithEvents rtbOutput As System.Windows.Forms.RichTextBox
    Friend WithEvents menuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents menuCopy As System.Windows.Forms.MenuItem
    Friend WithEvents tabOutput As System.Windows.Forms.TabPage
    Friend WithEvents MainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents MenuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents MenuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents MenuAnalysis As System.Windows.Forms.MenuItem
    Friend WithEvents menuSTREAMTREE_EstimateBranchLengths As System.Windows.Forms.MenuItem
    Friend WithEvents menuSTREAMTREE_MakeNJTree As System.Windows.Forms.MenuItem
    Friend WithEvents menuSTREAMTREE_NJ_CompareOBSVsFitted As System.Windows.Forms.MenuItem
    Friend WithEvents tabInput As System.Windows.Forms.TabPage
    Friend WithEvents rtbInput As System.Windows.Forms.RichTextBox
End Class
