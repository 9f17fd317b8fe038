Namespace Logger
Partial Class ErrorForm
#Region " Windows Form Designer generated code "
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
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
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents pbError As System.Windows.Forms.PictureBox
    Friend WithEvents btnStackTrace As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblInformation As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents HelpProvider As System.Windows.Forms.HelpProvider
    Friend WithEvents lblHowtTo As System.Windows.Forms.LinkLabel
    Friend WithEvents txtFirstError As System.Windows.Forms.TextBox
    Friend WithEvents txtStackTrace As System.Windows.Forms.TextBox
    Friend WithEvents imgList As System.Windows.Forms.ImageList

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ErrorForm))
        Me.btnCopy = New System.Windows.Forms.Button
        Me.txtFirstError = New System.Windows.Forms.TextBox
        Me.txtStackTrace = New System.Windows.Forms.TextBox
        Me.btnClose = New System.Windows.Forms.Button
        Me.pbError = New System.Windows.Forms.PictureBox
        Me.btnStackTrace = New System.Windows.Forms.Button
        Me.lblInformation = New System.Windows.Forms.Label
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.HelpProvider = New System.Windows.Forms.HelpProvider
        Me.lblHowtTo = New System.Windows.Forms.LinkLabel
        Me.imgList = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.pbError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCopy
        '
        Me.btnCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCopy.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCopy.Location = New System.Drawing.Point(10, 379)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(201, 26)
        Me.btnCopy.TabIndex = 14
        Me.btnCopy.Text = "btnCopy"
        '
        'txtFirstError
        '
        Me.txtFirstError.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFirstError.Location = New System.Drawing.Point(10, 55)
        Me.txtFirstError.Multiline = True
        Me.txtFirstError.Name = "txtFirstError"
        Me.txtFirstError.ReadOnly = True
        Me.txtFirstError.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtFirstError.Size = New System.Drawing.Size(437, 130)
        Me.txtFirstError.TabIndex = 11
        '
        'txtStackTrace
        '
        Me.txtStackTrace.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStackTrace.Location = New System.Drawing.Point(10, 231)
        Me.txtStackTrace.Multiline = True
        Me.txtStackTrace.Name = "txtStackTrace"
        Me.txtStackTrace.ReadOnly = True
        Me.txtStackTrace.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtStackTrace.Size = New System.Drawing.Size(437, 141)
        Me.txtStackTrace.TabIndex = 12
        Me.txtStackTrace.WordWrap = False
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnClose.Location = New System.Drawing.Point(358, 379)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(90, 25)
        Me.btnClose.TabIndex = 10
        Me.btnClose.Text = "&Close"
        '
        'pbError
        '
        Me.pbError.Image = CType(resources.GetObject("pbError.Image"), System.Drawing.Image)
        Me.pbError.Location = New System.Drawing.Point(14, 10)
        Me.pbError.Name = "pbError"
        Me.pbError.Size = New System.Drawing.Size(32, 32)
        Me.pbError.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pbError.TabIndex = 15
        Me.pbError.TabStop = False
        '
        'btnStackTrace
        '
        Me.btnStackTrace.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStackTrace.Location = New System.Drawing.Point(322, 194)
        Me.btnStackTrace.Name = "btnStackTrace"
        Me.btnStackTrace.Size = New System.Drawing.Size(125, 28)
        Me.btnStackTrace.TabIndex = 17
        Me.btnStackTrace.Text = "btnStackTrace"
        '
        'lblInformation
        '
        Me.lblInformation.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.lblInformation.Location = New System.Drawing.Point(64, 12)
        Me.lblInformation.Name = "lblInformation"
        Me.lblInformation.Size = New System.Drawing.Size(382, 40)
        Me.lblInformation.TabIndex = 20
        Me.lblInformation.Text = "lblInformation"
        '
        'HelpProvider
        '
        Me.HelpProvider.HelpNamespace = ""
        '
        'lblHowtTo
        '
        Me.lblHowtTo.Location = New System.Drawing.Point(10, 194)
        Me.lblHowtTo.Name = "lblHowtTo"
        Me.lblHowtTo.Size = New System.Drawing.Size(105, 18)
        Me.lblHowtTo.TabIndex = 22
        Me.lblHowtTo.TabStop = True
        Me.lblHowtTo.Text = "lblHowtTo"
        Me.lblHowtTo.Visible = False
        '
        'imgList
        '
        Me.imgList.ColorDepth = System.Windows.Forms.ColorDepth.Depth16Bit
        Me.imgList.ImageSize = New System.Drawing.Size(32, 32)
        Me.imgList.TransparentColor = System.Drawing.Color.Transparent
        '
        'ErrorForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(456, 411)
        Me.Controls.Add(Me.lblHowtTo)
        Me.Controls.Add(Me.lblInformation)
        Me.Controls.Add(Me.txtFirstError)
        Me.Controls.Add(Me.txtStackTrace)
        Me.Controls.Add(Me.btnStackTrace)
        Me.Controls.Add(Me.pbError)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnCopy)
        Me.KeyPreview = True
        Me.Name = "ErrorForm"
        Me.Text = "Messages"
        CType(Me.pbError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
End Namespace
