' A Windows Forms editor for the appSettings section of a .config file. It lists the key/value
' entries, lets the user add or update them together with an XML comment placed next to each
' entry, and restores the file from a backup. On Load it resolves the file path, copies the file
' to a ".old" sibling, opens an AppSettings wrapper, restores saved window geometry and fills the
' list view. Add and Update write through the wrapper and then rewrite the comment by
' regular-expression replacement on the raw file text, using the pattern held in the shared field
' expression. On closing, the wrapper is disposed and the geometry is written back into the same
' file.
Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.ComponentModel

Imports SysaLix.Common.IO
Imports SysaLix.Common.Logger
Imports SysaLix.Common.Logger.FixIt

Namespace XML
Public Class AppConfigForm

#Region "Как должен выглядеть итем"

    '<appSettings>
    '    <add key="ExternalTaskRemoteConstr" value="jgjkhkjkjj" />
    '    <!-- " БамПроцессный конфиг  "ExternalTaskRemoteConstr" \-_(ツ)_-/ jgjkhkjkjj -->

    '    <add key="ExternalTaskRemoteConstr1" value="jgjkhkjkjj1" />
    '    <!-- "ExternalTaskRemoteConstr1" jgjkhkjkjj1 -->

    '    <add key="BAMOnEventName" value="BAMOnEvent104"/>
    '    <!-- "BAMOnEvent104" \-_(ツ)_-/ Наименование события -->

    '    <add key="MaxEmails" value="2"/>
    '    <!-- "MaxEmails" \-_(ツ)_-/ Максимальное количество отправляемых писем -->

    '    <add key="Syncronization" value="true" /><!--true - Включена!-->

    '    <add key="Syncronization1" value="true1" />
    '    <!-- "Syncronization1" true1 -->

    '    <add key="SyncHex" value="45fffg"/>
    '  </appSettings>

#End Region

#Region " Переменные "
    ''' <summary>
    ''' Path of the config file being edited; every backup, read, regex search and write uses it,
    ''' and Load replaces it when it is empty or names a missing file.
    ''' </summary>
    Private appConfigFile As String
    Dim mAppSet As Specialized.NameValueCollection
    ''' <summary>
    ''' Live wrapper over the appSettings section with AutoSave on; it is recreated after each write
    ''' so it matches the file, and it is Nothing after unloading.
    ''' </summary>
    Private AppConfigSettings As AppSettings
    ''' <summary>
    ''' Shared between the enumeration in ListCustomSettings and the item built by Add and Update.
    ''' </summary>
    Private AppConfigItem As AppSetting
    ''' <summary>
    ''' Regex for the comment of one key, built by DefineCommentsExpression and read both by the
    ''' selection handler and by UpdateItemComments.
    ''' </summary>
    Private expression As String
#End Region

    ''' <summary>
    ''' Set before the form is shown to edit a specific file; Load overrides it with the current
    ''' AppDomain's configuration file when the value is empty or the file does not exist.
    ''' </summary>
    Public Overridable Property ConfigFileName() As String
        Get
            Return appConfigFile
        End Get
        Set(ByVal Value As String)
            appConfigFile = Value
        End Set
    End Property

#Region " Code "

    ''' <summary>
    ''' Entry point when the form runs on its own; Windows Forms requires a single-threaded
    ''' apartment on the UI thread.
    ''' </summary>
    <STAThread()> _
    Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New AppConfigForm())
    End Sub

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Меню "

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click
        MsgBox("В основной форме приложения, нажмите F1", MsgBoxStyle.Information, "Информация")
    End Sub

#End Region

#Region "События формы "

    ''' <summary>
    ''' Order matters: the path is resolved before the backup is taken, the backup exists before any
    ''' write, and LoadCfg creates the wrapper that ListCustomSettings needs, since that method
    ''' exits while the wrapper is Nothing. Exceptions are shown through ShowError instead of being
    ''' thrown, so the form still opens.
    ''' </summary>
    Private Sub AppConfigForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            XpStyle()
            prepareHelp()

            'Если Имя Конфиг Файла не пустое и если файл конфигурации существует, то перезаписыаем DomainAppConfig
            If appConfigFile Is Nothing OrElse _
                appConfigFile = "" OrElse _
                Not File.Exists(appConfigFile) Then
                'Иначе передаём Базовый конфиг
                Dim currentDomain As AppDomain = AppDomain.CurrentDomain
                appConfigFile = currentDomain.SetupInformation.ConfigurationFile
            End If

            ' A previous backup is removed first so the copy below captures the file as it is at
            ' this opening; Undo restores from that copy.
            If File.Exists(appConfigFile & ".old") Then
                FilesAndDir.FileDelete(appConfigFile & ".old", "")
            End If

            Call FilesAndDir.CopyFile(appConfigFile, appConfigFile & ".old", False)

            lblMessage.Text = ""

            Call LoadCfg()

            ' FormParameters opens its own AppSettings over the same file and does not touch
            ' AppConfigSettings.
            FormParameters(FormOptions.Load)

            ListCustomSettings()

        Catch ex As Exception
            ShowError(ErrorDetails(ex), MessageType.Errors)
        End Try
    End Sub

#Region " сохранка подробностей формы "

    ''' <summary>
    ''' FormClosing is passed as True so the list and text boxes are not cleared on a form that is
    ''' going away.
    ''' </summary>
    Private Sub AppConfigForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        UnloadConfigSettings(True)
        ' The geometry keys read on Load are written back here.
        FormParameters(FormOptions.Save)
    End Sub

    ''' <summary>
    ''' Releases the wrapper and empties the list and text boxes while leaving the form open.
    ''' </summary>
    Private Sub cmdUnload_Click(ByVal sender As Object, ByVal e As EventArgs)
        Call UnloadConfigSettings(False)
    End Sub

#End Region

#End Region

#Region "Sub-Функции"

#Region " Form Parameters "

    Enum FormOptions As Integer
        Save = 0
        Load = 1
    End Enum

    ''' <summary>
    ''' Keys are the form's Name plus a suffix, so a form named AppConfigForm stores
    ''' AppConfigFormTop, AppConfigFormLeft and so on. On Load, a missing or invalid TopMost falls
    ''' back to False. Any other failure stops the rest of the restore and shows a message box, so
    ''' geometry restored before the failure is kept.
    ''' </summary>
    Public Sub FormParameters(ByVal parameter As FormOptions)

        Dim Settings As New AppSettings(appConfigFile, True, "", "appSettings")
        Select Case parameter
            Case FormOptions.Save
                Settings.Add(Me.Name & "Top", Me.Top.ToString, "", "")
                Settings.Add(Me.Name & "Left", Me.Left.ToString, "", "")
                Settings.Add(Me.Name & "Width", Me.Width.ToString, "", "")
                Settings.Add(Me.Name & "Height", Me.Height.ToString, "", "")
                Settings.Add(Me.Name & "TopMost", TopMost.ToString, "", "")

                Exit Select
            Case FormOptions.Load
                Try
                    Try
                        TopMost = CBool(Settings.GetValue(Me.Name & "TopMost"))
                    Catch ex As Exception
                        TopMost = False 'Если нет сохранённой позиции, то поверх всех форм не отображаем
                    End Try

                    ' From here, a missing or non-numeric value throws and jumps to the message
                    ' box, skipping the remaining keys.
                    Me.Top = CInt(Settings.GetValue(Me.Name & "Top"))
                    If Me.Top < 0 Then Me.Top = 0

                    Me.Left = CInt(Settings.GetValue(Me.Name & "Left"))
                    If Me.Left < 0 Then Me.Left = 0

                    Dim desktopWidth As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                    Me.Width = CInt(Settings.GetValue(Me.Name & "Width"))
                    ' A width beyond the primary screen or below zero becomes half the screen; for
                    ' example, a saved 2500 on a 1920-pixel screen gives 960.
                    If Me.Width < 0 Or Me.Width > desktopWidth Then Me.Width = CInt(desktopWidth / 2)

                    Dim desktopHeight As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                    Me.Height = CInt(Settings.GetValue(Me.Name & "Height"))
                    If Me.Height < 0 Or Me.Height > desktopHeight Then Me.Height = CInt(desktopHeight / 2)
                Catch ex As Exception
                    MsgBox("Неправильные данные для восстановления формы в конфигурационном файле - " & vbNewLine & _
                           appConfigFile & vbNewLine & _
                           "Точные данные об ошибке находятся ниже" & vbNewLine & vbNewLine & _
                           ErrorDetails(ex), MsgBoxStyle.Critical, "ОШИБКА")
                End Try
        End Select
        Settings.Dispose()
        Settings = Nothing
    End Sub

#End Region

#Region " Стандарт / стиль "
    ''' <summary>
    ''' Enforces a minimum size of 488 by 328. Because setting Width or Height in FormParameters
    ''' raises Resize, restored values below these limits are raised as well.
    ''' </summary>
    Private Sub AppConfigForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.Width < 488 Then Me.Width = 488
        If Me.Height < 328 Then Me.Height = 328
    End Sub

    ''' <summary>
    ''' FlatStyle.System lets the operating system draw these controls, so they pick up the visual
    ''' styles enabled in Main.
    ''' </summary>
    Private Sub XpStyle()
        cmdAddNew.FlatStyle = FlatStyle.System
        cmdUndo.FlatStyle = FlatStyle.System
        cmdUpdate.FlatStyle = FlatStyle.System
        lblMessage.FlatStyle = System.Windows.Forms.FlatStyle.System
    End Sub

#End Region

#Region " Разгрузка "

    ''' <summary>
    ''' Returns at once when the wrapper is already gone, so repeated calls do nothing. Failures are
    ''' rethrown with the flag value added to the message.
    ''' </summary>
    Private Sub UnloadConfigSettings(ByVal FormClosing As Boolean)
        Try
            If AppConfigSettings Is Nothing Then Exit Sub
            AppConfigSettings.Dispose()
            AppConfigSettings = Nothing

            If Not FormClosing Then
                lvSettings.Items.Clear()
                txtSettingKey.Text = String.Empty
                txtSettingValue.Text = String.Empty
            End If
        Catch ex As Exception
            Throw New Exception("Ошибка в AppConfigForm.UnloadConfigSettings ()" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "FormClosing(Description missing) = " & FormClosing.ToString & _
                                vbNewLine & vbNewLine & vbNewLine & ErrorDetails(ex))
        End Try
    End Sub

#End Region

#Region "   Секция view / добавить / удалить настройки приложения"

    '***********************************************************************
    Private Sub ListCustomSettings()
        ' Перечислите exeName.config из элементов интерфейса "настройки"
        If AppConfigSettings Is Nothing Then Exit Sub
        ' Rebuilds the list from scratch: each entry becomes a row whose text is the key and whose
        ' first subitem is the value. The selection handler reads SubItems(0) and SubItems(1) and
        ' relies on this layout.
        Try
            ' Очистить элементы listview
            lvSettings.Items.Clear()

            'цикл через настройки приложения
            For Each AppConfigItem In AppConfigSettings
                lvSettings.Items.Add(AppConfigItem.Key).SubItems.Add(AppConfigItem.Value)
            Next

        Catch ex As Exception
            Throw New Exception("Ошибка в AppConfigForm.ListCustomSettings (Показать в списке все item из app.config)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                 ErrorDetails(ex))
        End Try
    End Sub

    '***********************************************************************
    Private Sub LoadCfg()

        ' Reopens the wrapper and empties the list; callers must follow with ListCustomSettings to
        ' refill it. Exceptions are rethrown carrying only the message and source.
        Try
            InitializeAppConfig()
            If lvSettings.Items.Count > 0 Then
                lvSettings.Items.Clear()
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message & " " & ex.Source)
        End Try

    End Sub

#End Region

#Region " Подвязка к listview " ' "multiselect" =false

    ''' <summary>
    ''' Acts only when exactly one row is selected. It copies the key and value into the text boxes,
    ''' then searches the raw file for that key's comment and shows only the first match.
    ''' </summary>
    Private Sub lvSettings_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSettings.SelectedIndexChanged
        lblMessage.Text = ""
        'check one (and only one) item is selected from listview!
        If lvSettings.SelectedItems.Count = 1 Then
            ' Поместите данные из пункта выбранного listview в txtbox
            txtSettingKey.Text = lvSettings.SelectedItems.Item(0).SubItems(0).Text
            txtSettingValue.Text = lvSettings.SelectedItems.Item(0).SubItems(1).Text

            DefineCommentsExpression()

            Dim finder As New RegexExp.FindReplace(appConfigFile)
            Dim hasError As Boolean = False
            Dim match As ArrayList = finder.GetMatchArrayList(expression, hasError, RegexExp.FindReplace.regexExpOptions.CMWC, False)
            If match.Count > 0 Then
                txtSettingComment.Text = match.Item(0).ToString()
                ' The cut starts two characters past the end of the key, skipping the closing
                ' quote and a space. For <!-- "MaxEmails" Max count -->, the key starts at index 6
                ' with length 9, so pos is 15 and Substring(17) gives "Max count -->", which
                ' becomes "Max count".
                Dim pos As Integer = txtSettingComment.Text.IndexOf(txtSettingKey.Text) + txtSettingKey.Text.Length
                txtSettingComment.Text = txtSettingComment.Text.Substring(pos + 2)
                txtSettingComment.Text = txtSettingComment.Text.Replace("-->", "").Trim()
            Else
                txtSettingComment.Text = ""
            End If
        End If
    End Sub

#End Region

#Region "   Добавить новый"
    '***********************************************************************
    Private Sub cmdAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddNew.Click
        ' Key and value must both be non-empty. The new entry is added through the wrapper before
        ' the comment is written, so the add element already exists when UpdateItemComments falls
        ' back to inserting a new comment. The wrapper is then reopened so it matches the
        ' rewritten file, and the list is refilled.
        Try
            If txtSettingKey.Text = String.Empty Then
                MessageBox.Show("You must enter a value for the key.", Me.Text, _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtSettingKey.Select()
                Return
            End If

            If txtSettingValue.Text = String.Empty Then
                MessageBox.Show("You must enter a value for the value field.", Me.Text, _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtSettingValue.Select()
                Return
            End If

            ' Добавить новый итем
            AppConfigItem = New AppSetting(txtSettingKey.Text, txtSettingValue.Text, "", "")
            AppConfigSettings.Add(AppConfigItem)

            ' The pattern is rebuilt from the typed key, so the comment lookup targets the new key
            ' and not the last selected one.
            DefineCommentsExpression()

            UpdateItemComments(txtSettingKey.Text, txtSettingComment.Text)

            InitializeAppConfig()

            ' Повторно загрузить listview итемов
            ListCustomSettings()

            lblMessage.Text = "New setting added."
        Catch ex As Exception
            Throw New Exception("Ошибка в Добавить новый Item в App.Config + комментарий" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                " " & vbNewLine & vbNewLine & _
                                ErrorDetails(ex))
        End Try
    End Sub

#End Region

#Region " Отменить. "


    ''' <summary>
    ''' Copies the backup taken at Load over the file, undoing every change made since the form
    ''' opened; without a backup it only reloads. The wrapper is reopened because the file changed
    ''' underneath it.
    ''' </summary>
    Private Sub cmdUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUndo.Click
        If File.Exists(appConfigFile & ".old") Then
            Call FilesAndDir.CopyFile(appConfigFile & ".old", appConfigFile, False)
        End If

        InitializeAppConfig()
        ' Перезагрузить наличие итема
        ListCustomSettings()

        lblMessage.Text = "Исходный конфигурационный файл - восстановлен"

    End Sub

#End Region

    '***********************************************************************
    Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        ' Uses the same validation as Add, but reports through ShowError. The comment pattern is
        ' not rebuilt here; it is the one built when the row was selected, so the key text should
        ' still match that selection.
        Cursor.Current = Cursors.WaitCursor

        Try
            If txtSettingKey.Text = String.Empty Then
                ShowError("You must enter a value for the key.")
                txtSettingKey.Select()
                Exit Sub
            End If

            If txtSettingValue.Text = String.Empty Then
                ShowError("You must enter a value for the value field.")
                txtSettingValue.Select()
                Exit Sub
            End If

            AppConfigItem = New AppSetting(txtSettingKey.Text, txtSettingValue.Text, "", "")
            AppConfigSettings.Update(AppConfigItem)

            UpdateItemComments(txtSettingKey.Text, txtSettingComment.Text)

            ' The file was rewritten by UpdateItemComments, so the wrapper is reopened before the
            ' list is refilled.
            LoadCfg()
            ' perform a reload of the item(s)
            ListCustomSettings()

            lblMessage.Text = "Existing setting updated!"
        Catch ex As Exception
            Throw New Exception("Ошибка в Update an existing item." & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                " " & vbNewLine & vbNewLine & _
                                ErrorDetails(ex))
        Finally
            ' Runs on every path, including the early Exit Sub returns after validation.
            Cursor.Current = Cursors.Default
        End Try
    End Sub


#Region " InitializeAppConfig "
    ''' <summary>
    ''' Always ends with a freshly opened wrapper with AutoSave on; the old one is disposed first so
    ''' it is released before the same file is reopened.
    ''' </summary>
    Private Sub InitializeAppConfig()
        If AppConfigSettings Is Nothing Then
            AppConfigSettings = New AppSettings(appConfigFile, True, "", "appSettings")
            AppConfigSettings.AutoSave = True
        Else
            AppConfigSettings.Dispose()
            AppConfigSettings = Nothing

            AppConfigSettings = New AppSettings(appConfigFile, True, "", "appSettings")
            AppConfigSettings.AutoSave = True
        End If
    End Sub

#End Region

#Region " Сохраняем Комментарий для переданного объекта Key "

    ''' <summary>
    ''' Works in two stages. First it tries to replace an existing comment matched by expression
    ''' with &lt;!-- "key" comments --&gt;. Otherwise it inserts a new comment just before the key's
    ''' add element. It returns False, writing nothing, when that element is matched zero times or
    ''' more than once.
    ''' </summary>
    Public Function UpdateItemComments(ByVal key As String, _
                                     ByVal comments As String) As Boolean
        Dim finder As New RegexExp.FindReplace(appConfigFile)

        Dim hasError As Boolean : hasError = False

        ' Replaces an existing comment for this key. The file is rewritten only when the replace
        ' returns text and leaves hasError False.
        Dim Replacement As String = finder.Replace(expression, "<!-- """ & key & """ " & comments & " -->", hasError, RegexExp.FindReplace.regexExpOptions.CMWC)
        If Replacement.Length > 0 And hasError = False Then
            FilesAndDir.WriteFile(appConfigFile, Replacement, "")

            finder = Nothing
            Return True
        Else
            ' Spaces become \s so the key can sit inside a regex; after the search they are turned
            ' back so the comment shows the key as typed, for example "Max Emails".
            key = key.Replace(" ", "\s")

            Dim addExpression As String = "\s+<add\skey=""" & key & """(.+?)>"
            Dim match As ArrayList = finder.GetMatchArrayList(addExpression, hasError, RegexExp.FindReplace.regexExpOptions.CMWC, False)

            key = key.Replace("\s", " ")

            ' Only a unique match gets a comment, so a key that appears twice is left without one.
            If match.Count = 1 Then
                ' The match begins with the whitespace captured by \s+ before <add, so the comment
                ' lands on its own line and the original indentation and element follow it. For
                ' example, CRLF plus four spaces plus <add key="MaxEmails" value="2"/> becomes
                ' CRLF, four spaces, <!-- "MaxEmails" text -->, then the original text.
                Replacement = finder.Replace(addExpression, vbCrLf & "    <!-- """ & key & """ " & comments & " -->" & match.Item(0).ToString, hasError, RegexExp.FindReplace.regexExpOptions.CMWC)

                FilesAndDir.WriteFile(appConfigFile, Replacement, "")

                finder = Nothing

                Return True
            Else
                finder = Nothing
                Return False
            End If
        End If


    End Function

    ''' <summary>
    ''' Builds &lt;!--\s+"key"\s+(.+?)--&gt;; the lazy group stops at the first closing marker.
    ''' Comments without the quoted key, such as the one after Syncronization in the sample above,
    ''' are not matched.
    ''' </summary>
    Private Sub DefineCommentsExpression()
        expression = "<!--\s+""" & txtSettingKey.Text.Replace(" ", "\s") & """\s+(.+?)-->"
    End Sub


#End Region

#Region "Показать ошибку"

    ''' <summary>
    ''' Resets the cursor and passes the message and the config path to FixIt.ShowWriteError. If
    ''' reporting itself fails, the details appear in a plain message box instead of propagating.
    ''' </summary>
    Private Sub ShowError(ByVal message As String, _
    Optional ByVal messageType As MessageType = MessageType.Errors, _
    Optional ByVal showMsg As Boolean = True)
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Dim errorLog As New FixIt
            errorLog.ShowWriteError(message, appConfigFile, messageType, showMsg, False, True)
        Catch e As Exception
            MsgBox(ErrorDetails(e))
        Finally
            message = Nothing
        End Try
    End Sub

#End Region

#Region "Помощь "


    ''' <summary>
    ''' Button captions and tooltips come from the library's resource strings and replace whatever
    ''' the designer set.
    ''' </summary>
    Private Sub prepareHelp()
        Me.ToolTip.SetToolTip(Me.cmdUndo, Global.SysaLix.Common.Strings.TTcmdUndo)
        Me.cmdUndo.Text = Global.SysaLix.Common.Strings.cmdUndo
        Me.ToolTip.SetToolTip(Me.cmdUpdate, Global.SysaLix.Common.Strings.TTcmdUpdate)
        Me.cmdUpdate.Text = Global.SysaLix.Common.Strings.cmdUpdate
        Me.ToolTip.SetToolTip(Me.lvSettings, Global.SysaLix.Common.Strings.TTlvSettings)
    End Sub

    Private Sub listViewClick(ByVal row As Integer)
        GotoRowItemListView(lvSettings, row)
    End Sub

    ''' <summary>
    ''' Row is one-based: it is decremented and clamped at zero, so 1 and 0 both select the first
    ''' item. A row past the end clears the selection and returns. BeginUpdate and EndUpdate pair up
    ''' on both exits so the list repaints only once.
    ''' </summary>
    Public Sub GotoRowItemListView(ByRef lvwView As ListView, ByVal Row As Integer)
        Try
            Row -= 1
            If Row < 0 Then Row = 0
            With lvwView
                .BeginUpdate()
                For Each lvwItem As ListViewItem In .SelectedItems
                    lvwItem.Selected = False
                    ' deselect all the items
                    lvwItem.Focused = False
                    ' deselect all the items
                Next
                If Row >= .Items.Count Then
                    .EndUpdate()
                    Exit Sub
                    ' again check the index isalways in range            
                End If
                .Focus()
                .Items(Row).Selected = True
                .EnsureVisible(Row)
                .EndUpdate()
            End With
        Catch ex As Exception
            Throw New Exception("Ошибка в AppConfigForm.GotoRowItemListView (Переход к Item в ListView)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "lvwView( ListView ) = " & lvwView.ToString & vbNewLine & _
                                "Row( Строка ListView ) = " & Row.ToString & vbNewLine & vbNewLine & vbNewLine & _
                                ErrorDetails(ex))
        End Try
    End Sub


#End Region

#End Region

#End Region

End Class
End Namespace
