Imports SysaLix.Common.RegexExp
Imports SysaLix.Common.IO

Namespace Logger
Public Class ErrorForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Raw report text set by the caller before Show. ErrorForm_Load parses it and strips each
    ''' consumed block from it, so after load it holds only the leftover text.
    ''' </summary>
    Public ClipboardMsg As String = String.Empty
    Public Language As String = "en"
    ''' <summary>
    ''' Read from the appSettings key of the same name in the constructor. When True, each block's
    ''' "&lt;StackTrace/&gt;Stack ...&gt;" segment is dropped instead of being relabelled "Error
    ''' source".
    ''' </summary>
    Public Obfuscation As Boolean = False
    ''' <summary>
    ''' Collapsed form height, set in ErrorForm_Load. Any Resize raised before then sees 0 here.
    ''' </summary>
    Private meMinHeight As Short
    Dim Strings As New StringsEn
    Dim Errors As New ErrorsEn

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        Dim psAssemblyName() As String
        Dim psConfigFile As String
        Dim psOldConfigFile As String

        Try
            ' For a FullName such as "MyApp, Version=..., Culture=..." the split yields "MyApp",
            ' giving APPDATA\MyApp\MyApp.exe.config. If GetEntryAssembly returns Nothing, the call
            ' throws and the path stays empty, so File.Exists below is False.
            psAssemblyName = System.Reflection.Assembly.GetEntryAssembly().FullName.Split(","c)
            psConfigFile = FilesAndDir.GetEnvironmentInfo("APPDATA", "") & "\" & psAssemblyName(0) & "\" & psAssemblyName(0) & ".exe.config"
        Catch ex As Exception
            psConfigFile = ""
        End Try

        psOldConfigFile = Wrapper.ProjectFile
        If System.IO.File.Exists(psConfigFile) Then
            ' The shared config path, saved above, is written back at the end of the constructor.
            Wrapper.ProjectFile = psConfigFile
            Try
                Obfuscation = CBool(Wrapper.GetValueFromAppConfig("Obfuscation", "appSettings"))
            Catch ex As Exception

            End Try
        End If

        ' Language still holds its initializer here, because callers can only set it after New
        ' returns.
        Select Case Language
            Case "ru-RU", "ru", "Ru", "RU", "rU"
                HelpProvider.HelpNamespace = Application.StartupPath & "\1ch-ru.chm"
            Case Else
                Me.Strings = New StringsEn
                Me.Errors = New ErrorsEn
                HelpProvider.HelpNamespace = Application.StartupPath & "\1ch-en.chm"
        End Select
        Wrapper.ProjectFile = psOldConfigFile
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Dispose()
        Me.Close()
    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        Try
            ' Passing True keeps the copied text on the clipboard after the application exits.
            ' Clipboard failures, such as another process holding it, are ignored.
            Clipboard.SetDataObject(txtFirstError.Text & ControlChars.NewLine & ControlChars.NewLine & txtStackTrace.Text, True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ErrorForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim poFindReplace As FindReplace = New FindReplace(ClipboardMsg)
        Dim psTmp As String
        Dim psTmp1 As String
        Dim piCount As Integer

        txtStackTrace.Text = "=====================================================================================================================" & System.Environment.NewLine
        ' Without the marker, the whole message is shown unparsed and the stack box keeps only its
        ' separator line.
        If ClipboardMsg.IndexOf("<StackTrace/>") < 0 Then
            txtFirstError.Text = ClipboardMsg
        Else
            ' Tags <0> through <FixIt.countError>, the numbers ErrorDetails has handed out, are tried
            ' in order. The first non-empty block becomes the main message; an unfound index leaves
            ' psTmp empty, so the search goes on.
            For piCount = 0 To FixIt.countError
                psTmp = poFindReplace.GetOneMatch("<" & piCount & ">.*?</" & piCount & ">", False, FindReplace.regexExpOptions.CMSWC)
                If psTmp <> "" Then
                    ClipboardMsg = ClipboardMsg.Replace(psTmp, "")
                    poFindReplace.TextToParse = ClipboardMsg
                    poFindReplace.TextToParse = psTmp
                    psTmp1 = poFindReplace.GetOneMatch("<StackTrace/>Stack.*?>", False, FindReplace.regexExpOptions.CMSWC)
                    If Obfuscation Then
                        'obfuscation
                        psTmp = psTmp.Replace(psTmp1, "")
                    End If
                    poFindReplace.TextToParse = ClipboardMsg
                    psTmp = psTmp.Replace("<" & piCount & ">", "").Replace("</" & piCount & ">", "")
                    ' Example: "<0><StackTrace/>Stack = Mod.Sub>Boom</0>" becomes "Error source",
                    ' a newline, then "Mod.Sub>Boom".
                    psTmp = psTmp.Replace("<StackTrace/>Stack = ", "Error source" & System.Environment.NewLine)
                End If
                If psTmp <> "" Then
                    txtFirstError.Text = psTmp
                    Exit For
                End If
            Next
            ' Stack blocks start right after the index used for the main message. If none of 0 to
            ' countError matched, the loop ended at countError + 1, so this starts one past it.
            piCount += 1
            For piCount = piCount To 999
                psTmp = poFindReplace.GetOneMatch("<" & piCount & ">.*?</" & piCount & ">", False, FindReplace.regexExpOptions.CMSWC)
                ' The first missing index ends the scan. Whatever text sat outside the tag blocks
                ' is placed above the main message. If indexes up to 999 are all present, this
                ' prepend never happens.
                If psTmp = "" Then
                    txtFirstError.Text = ClipboardMsg & ControlChars.NewLine & txtFirstError.Text
                    Exit For
                End If
                ClipboardMsg = ClipboardMsg.Replace(psTmp, "")
                poFindReplace.TextToParse = ClipboardMsg
                poFindReplace.TextToParse = psTmp
                psTmp1 = poFindReplace.GetOneMatch("<StackTrace/>Stack.*?>", False, FindReplace.regexExpOptions.CMSWC)
                If Obfuscation Then
                    'obfuscation
                    psTmp = psTmp.Replace(psTmp1, "")
                End If
                poFindReplace.TextToParse = ClipboardMsg
                psTmp = psTmp.Replace("<" & piCount & ">", "").Replace("</" & piCount & ">", "")
                psTmp = psTmp.Replace("<StackTrace/>Stack = ", "Error source" & System.Environment.NewLine)
                ' Each block gets its own separator line, so the stack box is a list of blocks
                ' divided by rules.
                txtStackTrace.Text += psTmp & System.Environment.NewLine & "=====================================================================================================================" & System.Environment.NewLine
            Next
        End If

        ' The collapsed height reaches 40 pixels past the top of the stack box. With the box at
        ' Y=120, the form opens 160 high, showing little more than the main message area.
        meMinHeight = CShort(txtStackTrace.Location.Y + 40)

        Me.Height = meMinHeight

        prepareHelp()
        ' TopMost keeps the report above the application's other windows. The caret is then put at
        ' the end of the main message.
        TopMost = True
        Me.Activate()
        Me.Focus()

        txtFirstError.SelectionStart = txtFirstError.Text.Length
        txtFirstError.Focus()
    End Sub


    ''' <summary>
    ''' Escape in ErrorForm_KeyUp also routes here directly.
    ''' </summary>
    Private Sub ErrorForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Dispose()
        Me.Close()
    End Sub

    ''' <summary>
    ''' With meMinHeight 160, a height of 192 or less snaps back to 160 and hides Copy and Close. A
    ''' height above 192 shows them, because it clears the 164 check. The width never ends below
    ''' 440.
    ''' </summary>
    Private Sub ErrorForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Width <= meMinHeight Then Width = meMinHeight

        If Height <= meMinHeight + 32 Then
            Height = meMinHeight
            btnCopy.Visible = False
            btnClose.Visible = False
        End If
        If Height > meMinHeight + 4 Then
            btnCopy.Visible = True
            btnClose.Visible = True
        End If
        If Width < 439 Then Width = 440

    End Sub

    Private Sub btnStackTrace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStackTrace.Click
        ' Expands the form past the collapsed height so the stack box and the Copy and Close
        ' buttons are visible.
        Me.Height = 464
        btnCopy.Visible = True
        btnClose.Visible = True
    End Sub

    Private Sub ErrorForm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If e.KeyCode = Keys.Escape Then
            Me.ErrorForm_Closed("", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Captions and tooltips come from the Strings instance chosen in the constructor. Every help
    ''' keyword uses the shared StringsEn.TTError and opens the help file's keyword index, while the
    ''' form itself opens the table of contents. Any exception is swallowed, so later settings are
    ''' skipped after a failure.
    ''' </summary>
    Private Sub prepareHelp()
        Try

            'set Error help
            '-------------------------------------------------------------------------------------------------
            Me.HelpProvider.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.TableOfContents)

            Me.ToolTip.SetToolTip(Me.btnStackTrace, Me.Strings.TTbtnStackTrace)
            Me.btnStackTrace.Text = Me.Strings.btnStackTrace
            Me.btnStackTrace.FlatStyle = System.Windows.Forms.FlatStyle.System

            Me.ToolTip.SetToolTip(Me.btnCopy, Me.Strings.TTbtnCopy)
            Me.btnCopy.Text = Me.Strings.btnCopy

            Me.lblHowtTo.Text = Me.Strings.lblHowtTo
            Me.ToolTip.SetToolTip(Me.lblHowtTo, Me.Strings.TTlblHowtTo)
            Me.HelpProvider.SetHelpKeyword(lblHowtTo, StringsEn.TTError)
            Me.HelpProvider.SetHelpNavigator(lblHowtTo, System.Windows.Forms.HelpNavigator.KeywordIndex)
            Me.lblHowtTo.FlatStyle = System.Windows.Forms.FlatStyle.System

            Me.HelpProvider.SetHelpKeyword(btnStackTrace, StringsEn.TTError)
            Me.HelpProvider.SetHelpNavigator(btnStackTrace, System.Windows.Forms.HelpNavigator.KeywordIndex)

            Me.lblInformation.Text = Me.Strings.lblInformation
            Me.ToolTip.SetToolTip(Me.lblInformation, Me.Strings.TTlblInformation)
            Me.HelpProvider.SetHelpKeyword(lblInformation, StringsEn.TTError)
            Me.HelpProvider.SetHelpNavigator(lblInformation, System.Windows.Forms.HelpNavigator.KeywordIndex)
            Me.lblInformation.FlatStyle = System.Windows.Forms.FlatStyle.System


            Me.HelpProvider.SetHelpKeyword(Me.txtFirstError, StringsEn.TTError)
            Me.HelpProvider.SetHelpKeyword(Me.txtStackTrace, StringsEn.TTError)
            Me.HelpProvider.SetHelpKeyword(Me.btnClose, StringsEn.TTError)
            Me.HelpProvider.SetHelpKeyword(btnCopy, StringsEn.TTError)

            Me.HelpProvider.SetHelpNavigator(Me.txtFirstError, System.Windows.Forms.HelpNavigator.KeywordIndex)
            Me.HelpProvider.SetHelpNavigator(Me.txtStackTrace, System.Windows.Forms.HelpNavigator.KeywordIndex)
            Me.HelpProvider.SetHelpNavigator(Me.btnClose, System.Windows.Forms.HelpNavigator.KeywordIndex)
            Me.HelpProvider.SetHelpNavigator(btnCopy, System.Windows.Forms.HelpNavigator.KeywordIndex)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Applies the same expansion as btnStackTrace_Click.
    ''' </summary>
    Private Sub lblStackTrace_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        Me.Height = 464
        btnCopy.Visible = True
        btnClose.Visible = True

    End Sub
End Class
End Namespace
