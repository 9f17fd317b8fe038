Option Strict On
Option Explicit On 

Namespace XML
Partial Class AppConfigForm
    Inherits System.Windows.Forms.Form

#Region " выгрузка "
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

#Region " переменные "
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents cmdUpdate As System.Windows.Forms.Button
    Friend WithEvents cmdAddNew As System.Windows.Forms.Button
    Friend WithEvents txtSettingValue As System.Windows.Forms.TextBox
    Friend WithEvents lblSettingKey As System.Windows.Forms.Label
    Friend WithEvents txtSettingKey As System.Windows.Forms.TextBox
    Friend WithEvents lvSettings As System.Windows.Forms.ListView
    Friend WithEvents chKey As System.Windows.Forms.ColumnHeader
    Friend WithEvents chValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblSettingValue As System.Windows.Forms.Label
    Friend WithEvents lblSettingsComment As System.Windows.Forms.Label
    Friend WithEvents txtSettingComment As System.Windows.Forms.TextBox
    Friend WithEvents cmdUndo As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents ImageList As System.Windows.Forms.ImageList
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Private components As System.ComponentModel.IContainer
#End Region

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AppConfigForm))
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mnuHelp = New System.Windows.Forms.MenuItem
        Me.cmdUndo = New System.Windows.Forms.Button
        Me.cmdUpdate = New System.Windows.Forms.Button
        Me.cmdAddNew = New System.Windows.Forms.Button
        Me.lblSettingValue = New System.Windows.Forms.Label
        Me.txtSettingValue = New System.Windows.Forms.TextBox
        Me.lblSettingKey = New System.Windows.Forms.Label
        Me.txtSettingKey = New System.Windows.Forms.TextBox
        Me.lvSettings = New System.Windows.Forms.ListView
        Me.chKey = New System.Windows.Forms.ColumnHeader
        Me.chValue = New System.Windows.Forms.ColumnHeader
        Me.lblSettingsComment = New System.Windows.Forms.Label
        Me.txtSettingComment = New System.Windows.Forms.TextBox
        Me.lblMessage = New System.Windows.Forms.Label
        Me.ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuHelp})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuExit})
        Me.mnuFile.Text = "&File"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 0
        Me.mnuExit.Text = "E&xit"
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 1
        Me.mnuHelp.Text = "&Help"
        '
        'cmdUndo
        '
        Me.cmdUndo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdUndo.Location = New System.Drawing.Point(392, 248)
        Me.cmdUndo.Name = "cmdUndo"
        Me.cmdUndo.Size = New System.Drawing.Size(80, 23)
        Me.cmdUndo.TabIndex = 17
        Me.cmdUndo.Text = "cmdUndo"
        '
        'cmdUpdate
        '
        Me.cmdUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdUpdate.Location = New System.Drawing.Point(304, 248)
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.Size = New System.Drawing.Size(80, 23)
        Me.cmdUpdate.TabIndex = 16
        Me.cmdUpdate.Text = "cmdUpdate"
        '
        'cmdAddNew
        '
        Me.cmdAddNew.Enabled = False
        Me.cmdAddNew.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdAddNew.Location = New System.Drawing.Point(328, 104)
        Me.cmdAddNew.Name = "cmdAddNew"
        Me.cmdAddNew.Size = New System.Drawing.Size(140, 23)
        Me.cmdAddNew.TabIndex = 15
        Me.cmdAddNew.Text = "&Add New Item"
        Me.cmdAddNew.Visible = False
        '
        'lblSettingValue
        '
        Me.lblSettingValue.Location = New System.Drawing.Point(8, 216)
        Me.lblSettingValue.Name = "lblSettingValue"
        Me.lblSettingValue.Size = New System.Drawing.Size(50, 23)
        Me.lblSettingValue.TabIndex = 21
        Me.lblSettingValue.Text = "&Value:"
        '
        'txtSettingValue
        '
        Me.txtSettingValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtSettingValue.Location = New System.Drawing.Point(72, 216)
        Me.txtSettingValue.Multiline = True
        Me.txtSettingValue.Name = "txtSettingValue"
        Me.txtSettingValue.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSettingValue.Size = New System.Drawing.Size(400, 24)
        Me.txtSettingValue.TabIndex = 22
        Me.txtSettingValue.Text = ""
        '
        'lblSettingKey
        '
        Me.lblSettingKey.Location = New System.Drawing.Point(8, 192)
        Me.lblSettingKey.Name = "lblSettingKey"
        Me.lblSettingKey.Size = New System.Drawing.Size(50, 23)
        Me.lblSettingKey.TabIndex = 19
        Me.lblSettingKey.Text = "&Key:"
        '
        'txtSettingKey
        '
        Me.txtSettingKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSettingKey.Enabled = False
        Me.txtSettingKey.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtSettingKey.Location = New System.Drawing.Point(72, 192)
        Me.txtSettingKey.Name = "txtSettingKey"
        Me.txtSettingKey.Size = New System.Drawing.Size(400, 20)
        Me.txtSettingKey.TabIndex = 20
        Me.txtSettingKey.Text = ""
        '
        'lvSettings
        '
        Me.lvSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvSettings.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chKey, Me.chValue})
        Me.lvSettings.FullRowSelect = True
        Me.lvSettings.Location = New System.Drawing.Point(8, 8)
        Me.lvSettings.MultiSelect = False
        Me.lvSettings.Name = "lvSettings"
        Me.lvSettings.Size = New System.Drawing.Size(464, 152)
        Me.lvSettings.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvSettings.TabIndex = 18
        Me.lvSettings.Tag = "просто Тест"
        Me.lvSettings.View = System.Windows.Forms.View.Details
        '
        'chKey
        '
        Me.chKey.Text = "Key"
        Me.chKey.Width = 165
        '
        'chValue
        '
        Me.chValue.Text = "Value"
        Me.chValue.Width = 294
        '
        'lblSettingsComment
        '
        Me.lblSettingsComment.Location = New System.Drawing.Point(8, 168)
        Me.lblSettingsComment.Name = "lblSettingsComment"
        Me.lblSettingsComment.Size = New System.Drawing.Size(56, 23)
        Me.lblSettingsComment.TabIndex = 24
        Me.lblSettingsComment.Text = "&Comment:"
        '
        'txtSettingComment
        '
        Me.txtSettingComment.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSettingComment.Location = New System.Drawing.Point(72, 168)
        Me.txtSettingComment.Name = "txtSettingComment"
        Me.txtSettingComment.Size = New System.Drawing.Size(400, 20)
        Me.txtSettingComment.TabIndex = 25
        Me.txtSettingComment.Text = ""
        '
        'lblMessage
        '
        Me.lblMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMessage.Location = New System.Drawing.Point(8, 248)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(288, 23)
        Me.lblMessage.TabIndex = 26
        Me.lblMessage.Text = "lblMessage"
        '
        'ImageList
        '
        Me.ImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'AppConfigForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(480, 278)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.txtSettingComment)
        Me.Controls.Add(Me.txtSettingValue)
        Me.Controls.Add(Me.txtSettingKey)
        Me.Controls.Add(Me.lblSettingsComment)
        Me.Controls.Add(Me.cmdUndo)
        Me.Controls.Add(Me.cmdUpdate)
        Me.Controls.Add(Me.cmdAddNew)
        Me.Controls.Add(Me.lblSettingValue)
        Me.Controls.Add(Me.lblSettingKey)
        Me.Controls.Add(Me.lvSettings)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.mnuMain
        Me.MinimizeBox = False
        Me.Name = "AppConfigForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Edit config file"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
