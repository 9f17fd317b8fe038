Option Strict Off
Option Explicit On

Imports SysaLix.Common.XML

Namespace Logger
''' <summary>
''' Both paths are shared state, so every caller reads and changes the same files.
''' </summary>
Public Class Wrapper
    ''' <summary>Путь и имя файла конфигурации</summary>
    Public Shared appConfigFile As String

    ''' <summary>Путь и имя проектного файла</summary>
    Public Shared ProjectFile As String

#Region "Public methods"

    ''' <summary>Сообщить об ошибке/предупреждение</summary>
    ''' <param name="message">Сообщение</param>
    ''' <param name="messageType">Тип сообщения: Информация/Предупреждение/Ошибка</param>
    ''' <param name="showMsg">Показать МСГБокс с сообщением</param>
    ''' <Remarks>Все поля кроме message являются не обязательыми и не обязательно задавать для этого значения.
    ''' Если нужно показать только сообщение,то нужно выполнить вызов 
    ''' EvlevikCommon.Wrapper.ShowError(message)
    ''' </Remarks>
    Public Shared Sub ShowError(ByVal message As String, Optional ByVal messageType As Constants.MessageType = Constants.MessageType.Errors, _
                          Optional ByVal showMsg As Boolean = True, Optional ByVal isTop As Boolean = False, Optional ByVal isMsgBox As Boolean = True)
        'создаем и записываем инфо

        If message Is Nothing OrElse message.Length = 0 Then Exit Sub

        ' An empty or missing config path falls back to the running application's own .config
        ' file. The fallback is stored back into appConfigFile, so later calls reuse it.
        If appConfigFile = "" OrElse Not System.IO.File.Exists(appConfigFile) = True Then
            appConfigFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        End If

        Try
            ' Resets any wait cursor so the user can respond to the message.
            Cursor.Current = Cursors.Default
            Dim oFI As New FixIt
            oFI.ShowWriteError(message, appConfigFile, messageType, showMsg, isTop, isMsgBox)
        Catch ex As Exception
            ' If logging or display fails, the user still sees the original message, with the
            ' details of that failure appended.
            MsgBox(message & vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        Finally
            message = Nothing
        End Try
    End Sub

    ''' <summary>Вернуть значение из файла проекта App.config</summary>
    ''' <param name="key">Ключ вернуть значение по ключу</param>
    ''' <returns>Значение соответствующее ключу</returns>
    Public Shared Function GetValueFromAppConfig(ByVal key As String, Optional section As String = "appSettings") As String

        Dim value As String
        ' A missing project file returns Nothing, the same result as a missing key.
        If System.IO.File.Exists(ProjectFile) = False Then
            value = Nothing
        Else
            Try
                Dim oAS As New SysaLix.Common.XML.AppSettings(ProjectFile, True, "", section)
                ' The element path is built from the section name, e.g. "appSettings" gives
                ' "configuration//appSettings".
                oAS.APPSETTINGS_ELEMENT = "configuration//" & section ' "appSettings"

                If oAS.KeyExists(key) Then
                    value = oAS.GetValue(key)
                Else
                    value = Nothing
                End If

                oAS.Dispose()
                oAS = Nothing
            Catch ex As Exception
                ' A read error is rethrown with the key, section and file named, so the failing
                ' lookup can be identified.
                Throw New Exception("Error in Wrapper.GetValueFromAppConfig " & vbNewLine & _
                                    "details :" & vbNewLine & _
                                    "Key = " & key.ToString & vbNewLine & _
                                    "section = " & section.ToString & vbNewLine & _
                                    "ProjectFile = " & ProjectFile.ToString & vbNewLine & vbNewLine & _
                                    SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
            End Try
        End If

        Return value

    End Function


    ''' <summary>Добавить строку или изменить значение</summary>
    ''' <param name="key">Ключ </param>
    ''' <param name="value">Значение</param>
    ''' <param name="section">section в App.config</param>
    ''' <param name="type">тип данных</param>
    ''' <param name="description">значение</param>
    Public Shared Function SaveValueToAppConfig(ByVal key As String, ByVal value As String, Optional section As String = "appSettings", Optional type As String = "String", Optional description As String = "") As Boolean
        Try
            ' Writes go to ProjectFile, not appConfigFile. Errors are rethrown to the caller.
            Dim oAS As New SysaLix.Common.XML.AppSettings(ProjectFile, True, "", section)
            oAS.APPSETTINGS_ELEMENT = "configuration//" & section ' "appSettings"
            oAS.Add(key, value, type, description)
            oAS.Dispose()
            Return True
        Catch ex As Exception
            Throw New Exception(SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>Добавить строку или изменить значение</summary>
    ''' <param name="key">Ключ </param>
    ''' <param name="value">Значение</param>
    ''' <param name="section">section в App.config</param>
    ''' <param name="type">тип данных</param>
    ''' <param name="description">значение</param>
    Public Shared Function AddKeyToAppConfig(ByVal key As String, ByVal value As String, ByVal section As String, ByVal type As String, ByVal description As String) As String

        ' Here an empty section falls back to appSettings. SaveValueToAppConfig passes the section
        ' through unchanged.
        If section = "" Then section = "appSettings"
        Try
            Dim oAS As New SysaLix.Common.XML.AppSettings(ProjectFile, True, "", section)
            oAS.APPSETTINGS_ELEMENT = "configuration//" & section ' "appSettings"

            oAS.Add(key, value, type, description)

            oAS.Dispose()

            ' Returns an empty string on success and the error details on failure, so write errors
            ' are returned instead of thrown.
            AddKeyToAppConfig = ""
        Catch ex As Exception
            AddKeyToAppConfig = SysaLix.Common.Logger.FixIt.ErrorDetails(ex)
        End Try
    End Function

#End Region

End Class
End Namespace
