Imports SysaLix.Common.IO
Imports SysaLix.Common.XML

Namespace Logger
' Процедуры записи сообщения в различные журналы
Public Class FixIt
    ''' <summary>
    ''' Path of the XML config file whose appSettings section is opened anew by every
    ''' GetValueFromAppConfig and SaveValueToAppConfig call. The constructors set it and
    ''' ShowWriteError replaces it, so later reads use the latest path.
    ''' </summary>
    Private appConfigFile As String
    ''' <summary>
    ''' Target file for the instance LogToFile overloads, which pass it to the shared WriteMessage.
    ''' </summary>
    Private m_fileName As String
    Private m_ThreadName As String
    
    ' захват рабочего стола
    Private captureThread As System.Threading.Thread
    ''' <summary>
    ''' Carries the capture file path from startCapture to captureWindow, because the thread entry
    ''' point takes no arguments.
    ''' </summary>
    Private pathCapture As String
    Private messageFlow As String
    ''' <summary>
    ''' Field separator of flow-log lines. It defaults to "&lt;/fp/&gt;" when the config has no
    ''' value, and CreateNewFlowFile overwrites it with its own argument.
    ''' </summary>
    Private m_separator As String
    ''' <summary>
    ''' Delay in milliseconds read from the "sleepTime" key; captureWindow waits one and a half
    ''' times this before capturing.
    ''' </summary>
    Private sleepTime As Short
    ''' <summary>
    ''' Index of the next colour getShapeColor hands out. It is never reset, so repeated runs of
    ''' CreateArrayBusinessProcess on the same instance continue the colour cycle where the previous
    ''' run stopped.
    ''' </summary>
    Private colorCount As Integer
    ''' <summary>
    ''' Path of the flow log that WriteFlowMessage appends to and CreateArrayBusinessProcess reads
    ''' back.
    ''' </summary>
    Private m_processFlowLogFileName As String
    ''' <summary>
    ''' Text at which getProcessName cuts. It stays Nothing until CreateArrayBusinessProcess assigns
    ''' it, and every call of getProcessName happens after that assignment.
    ''' </summary>
    Private m_splitter As String
    Public isDeleteNameTime As Boolean
    Private cStrAppName As String

    ''' <summary>
    ''' Number placed in every ErrorDetails result as an opening tag and a matching closing tag. It
    ''' is shared by all instances and advances once for each formatted exception that gets a stack
    ''' section.
    ''' </summary>
    Public Shared countError As Integer = 0 'номер ошибки
    Private Shared arrList(0) As String


    ''' <summary>
    ''' Must be set before either LogToFile overload runs, since both write to this path.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return m_fileName
        End Get
        Set(ByVal Value As String)
            m_fileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the running application's own config file. Both lookups are wrapped, so a bad config
    ''' never stops construction; the values fall back to "&lt;/fp/&gt;" and 0.
    ''' </summary>
    Public Sub New()
        Dim CurrentDomain As AppDomain = AppDomain.CurrentDomain
        appConfigFile = CurrentDomain.SetupInformation.ConfigurationFile


        Try
            ' GetValueFromAppConfig returns Nothing for a missing file or key and "" when reading
            ' fails. VB string equality treats Nothing as "", so the check after this Try covers
            ' both cases.
            m_separator = GetValueFromAppConfig("FlowPocessSeparator")
        Catch ex As Exception
            m_separator = "</fp/>"
        End Try
        If m_separator = "" Then m_separator = "</fp/>"
        ' A missing key gives Nothing, which CShort turns into 0. An empty or non-numeric value
        ' makes CShort throw, and the Catch also gives 0.
        Try
            sleepTime = CShort(GetValueFromAppConfig("sleepTime"))
        Catch ex As Exception
            sleepTime = 0
        End Try
    End Sub

    ''' <summary>
    ''' Same defaults as the parameterless constructor but without the Try blocks, so a non-numeric
    ''' "sleepTime" value makes construction throw.
    ''' </summary>
    Public Sub New(ByVal flowLogFileName As String)
        Dim CurrentDomain As AppDomain = AppDomain.CurrentDomain
        appConfigFile = CurrentDomain.SetupInformation.ConfigurationFile

        Me.processFlowLogFileName = flowLogFileName
        m_separator = GetValueFromAppConfig("FlowPocessSeparator")
        If m_separator = "" Then m_separator = "</fp/>"
        sleepTime = CShort(GetValueFromAppConfig("sleepTime"))


    End Sub

    ''' <summary>
    ''' Reads settings from the given config path instead of the application's own one. A
    ''' non-numeric "sleepTime" value throws out of this constructor.
    ''' </summary>
    Public Sub New(ByVal flowLogFileName As String, ByVal configFile As String)
        appConfigFile = configFile

        Me.processFlowLogFileName = flowLogFileName
        m_separator = GetValueFromAppConfig("FlowPocessSeparator")
        ' Same effect as the plain "" test in the other constructors, since VB already treats
        ' Nothing as equal to "".
        If m_separator Is Nothing OrElse m_separator = "" Then m_separator = "</fp/>"
        sleepTime = CShort(GetValueFromAppConfig("sleepTime"))


    End Sub

    ''' <summary>
    ''' The exception is flattened to text by ErrorDetails, which also advances countError, before
    ''' being appended to FileName.
    ''' </summary>
    Public Sub LogToFile(ByVal message As Exception, ByVal severity As Constants.MessageType)
        FixIt.WriteMessage(Me.FileName, FixIt.ErrorDetails(message), severity)
    End Sub

    Public Sub LogToFile(ByVal message As String, ByVal severity As Constants.MessageType)
        FixIt.WriteMessage(Me.FileName, message, severity)
    End Sub

    'Запись сообщения в файл
    Public Shared Sub WriteMessage(ByVal fileName As String, ByVal message As String, ByVal severity As Constants.MessageType)
        ' Appends one line made of the current date and time, the severity name and the message to
        ' fileName, creating its folder first. Any failure is rethrown as a plain Exception whose
        ' text is ErrorDetails of the original, so callers never see the original exception type.
        Dim logFile As System.IO.FileStream = Nothing
        Dim theWriter As System.IO.StreamWriter = Nothing
        Dim sb As New System.Text.StringBuilder

        Try
            Dim dir As String = System.IO.Path.GetDirectoryName(fileName)
            FilesAndDir.CreateDir(dir, "")
            ' OpenOrCreate keeps existing content instead of truncating it, so the seek below is
            ' what turns the write into an append.
            logFile = New System.IO.FileStream(fileName, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)

            theWriter = New System.IO.StreamWriter(logFile)
            ' Without this seek the writer would start at offset 0 and overwrite the oldest lines
            ' of the file.
            theWriter.BaseStream.Seek(0, System.IO.SeekOrigin.End)

            sb.Append(DateTime.Now.ToString & " " & severity.ToString & " ").Append("").Append(message)
            theWriter.WriteLine(sb.ToString)

            theWriter.Flush()
            theWriter.Close()
        Catch ex As Exception
            Throw New Exception(FixIt.ErrorDetails(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Removes every entry of the named Windows event log but keeps the log itself; DeleteLog
    ''' removes the log as a whole.
    ''' </summary>
    Public Sub ClearLogEntries(ByVal logName As String)
        'Очищаем журнал 
        'parameters:
        '	logName - название журнала. MUST BE PUBLIC
        Dim eventLogInstance As New System.Diagnostics.EventLog
        eventLogInstance.Log = logName
        eventLogInstance.Clear()
    End Sub

    Public Sub DeleteLog(ByVal logName As String)
        'Удаляем журнал целиком
        'parameters:
        '	logName - название журнала. MUST BE PUBLIC
        System.Diagnostics.EventLog.Delete(logName)
    End Sub

    ' Name of the event log to write to
    '
    ' Name of the source of the log entry.
    '
    ' Message to write to log
    '
    ' Type of event
    '
    ' Event ID of event
    '
    ' Category ID of event
    Public Sub WriteLogEntry(ByVal logName As String, ByVal logSource As String, ByVal logMessage As String, ByVal logType As System.Diagnostics.EventLogEntryType, ByVal logId As Integer, ByVal category As Short)
        'Записываем информацию в журнал 
        'parameters:
        '	logName - название журнала. MUST BE PUBLIC
        '	logSource - здесь можно ввести любую строку которая идентифицирует источник
        '                        (приложение) которое запускает журнал. 
        '                        MUST BE UNIQUE!. 
        '                            MUST BE PUBLIC
        '	logMessage - сообщение
        '       logType - тип InfoIn (.Error, .Warning, .Information)
        '	logId - ID события от разработчика. Можно использовать GenerateID для идентификации.
        '                           MUST BE PUBLIC
        '	category - любое, (ПРИНИМАЙ = 0)
        'Записываем информацию в журнал
        Dim eventLogToWrite As New System.Diagnostics.EventLog()
        ' This instance is only closed at the end. The entry itself is written through the shared
        ' EventLog.WriteEntry by source, so the Log value set here does not decide where the entry
        ' lands.
        eventLogToWrite.Log = logName

        'Если нужно, то вносим новый источник сообщений
        If Not System.Diagnostics.EventLog.SourceExists(logSource) Then
            'MUST BE PUBLIC!
            System.Diagnostics.EventLog.CreateEventSource(logSource, logName)
        End If

        ' The source must be registered before this call. A source registered earlier keeps its
        ' original log, so the entry goes to that log even when logName differs.
        System.Diagnostics.EventLog.WriteEntry(logSource, logMessage, logType, logId, category)
        'MUST BE PUBLIC
        eventLogToWrite.Close()
    End Sub

    ''' <summary>
    ''' Writes one entry into a file kept near maxFileSize by wrapping to the start, and returns the
    ''' offset the caller must pass as lastPosition next time; 0 means the start of the file. Each
    ''' entry is followed by a marker line that calls it the newest, and the next entry is written
    ''' over that marker, so only one marker stays in the file. Example: a new file and a
    ''' 40-character timestamped text set lastPosition to -1 after the write and return 39; the next
    ''' entry starts at offset 40, where the marker began.
    ''' </summary>
    Public Shared Function WriteToCyclicLog(ByVal fileName As String, ByVal message As String, ByVal Severity As SysaLix.Common.Constants.MessageType, ByVal lastPosition As Integer, ByVal maxFileSize As Integer) As Integer
        ' вертает очередную позицию для осуществления записи.
        Const bottomLine As String = vbCrLf & "**** Самая последняя запись находится над этой строкой ****"
        Dim myWriter As System.IO.BinaryWriter
        Dim messageArray() As Byte
        Dim positionCyclicLog As Integer

        Try
            ' A missing file resets the position, so the first entry goes to offset 0 whatever
            ' position the caller stored.
            If Not System.IO.File.Exists(fileName) Then lastPosition = 0

            ' если нет директории, то создаём. исключения не обрабатываем.
            ' пусть вылетает.
            Dim dirName As String = System.IO.Path.GetDirectoryName(fileName)
            System.IO.Directory.CreateDirectory(dirName)

            ' OpenOrCreate keeps the old bytes and the file is never truncated, so older text
            ' beyond the newest entry remains after a wrap.
            myWriter = New System.IO.BinaryWriter(System.IO.File.Open(fileName, System.IO.FileMode.OpenOrCreate))

            message = DateTime.Now.ToString() & " " & Severity.ToString() & " " & message

            ' The length is held in a Short, so the timestamped message must stay under 32768
            ' characters, or the conversion throws and the error is rethrown.
            Dim LenMsg As Short = CShort(message.Length)
            ' добавили 2 символа, чтобы записать перевод строки, когда будет текущая запись
            ' в середине файла. 2 - это vbCrLf.
            If lastPosition + LenMsg + bottomLine.Length + 2 < maxFileSize And lastPosition <> 0 Then
                ' запись по середине файла
                message = vbCrLf & message ' сообщение теперь длиннее на 2 знака.
            End If
            ' Recomputed so it includes the leading line break. The marker and trailing break are
            ' added after this, so the returned position stops at the end of the message and the
            ' next entry overwrites the marker.
            LenMsg = CShort(message.Length)
            '
            ' вставляем после текущей записи строку bottomLine. тоже +2 символа.
            message = message & bottomLine & vbCrLf

            ' Total bytes to write: the optional leading break, the message, the marker and the
            ' final break, one byte per character.
            Dim temp As Short = CShort(message.Length)
            ReDim messageArray(temp - 1)


            ' Asc gives each character's code in the system ANSI code page, and each code is
            ' stored as a single byte.
            For i As Short = 0 To temp - 1
                'переконвертируем в ASCII-символы
                messageArray(i) = CByte(Asc(message.Substring(i, 1)))
            Next

            ' условие определяет позиционирование на файле
            If lastPosition + messageArray.GetUpperBound(0) + 1 > maxFileSize Or lastPosition = 0 Then
                ' или начало файла, или nearly в конец...
                myWriter.Seek(0, System.IO.SeekOrigin.Begin) ' отбрасываем запись, которая там была раньше.
                ' Reached when the entry would pass maxFileSize or the file is new, so the entry
                ' goes to offset 0. Example with maxFileSize 1000, lastPosition 900 and a 120-byte
                ' entry: 900 + 120 > 1000, so the entry wraps to the start.
                myWriter.Write(messageArray)
                If lastPosition <> 0 Then
                    ' удаляемпредыдущую нижнюю строку.
                    ReDim messageArray(0 To bottomLine.Length - 1)
                    For i As Short = 0 To bottomLine.Length - 1
                        'переконвертируем в ASCII-символы
                        messageArray(i) = CByte(Asc(" "))
                    Next
                    ' Overwrites the previous marker, which starts right after the previous
                    ' message, with the same number of spaces, so only the new marker remains
                    ' visible.
                    myWriter.Seek(lastPosition + 1, System.IO.SeekOrigin.Begin)
                    myWriter.Write(messageArray)
                End If
                ' Set to -1 because every write starts at lastPosition + 1; returning -1 + LenMsg
                ' places the next write directly after this message.
                lastPosition = -1
            Else
                ' в середину файла
                myWriter.Seek(lastPosition + 1, System.IO.SeekOrigin.Begin)
                ' Normal case: the entry starts right after the previous message, over that
                ' message's marker.
                myWriter.Write(messageArray)
            End If

            ' Example: lastPosition 39 and a 42-character message, counting its leading break,
            ' return 81.
            positionCyclicLog = lastPosition + LenMsg
            myWriter.Close()

        Catch globError As Exception
            positionCyclicLog = 0
            Throw New Exception(FixIt.ErrorDetails(globError))
        End Try
        Return positionCyclicLog
    End Function

    ''' <summary>
    ''' Builds multi-line text from the counter tag, the message, the inner exception text if any
    ''' and the exception type. It then adds either the raw stack trace or the module, procedure and
    ''' line parsed from the last stack line, and closes with the matching counter tag. Example:
    ''' with countError 5 the text starts with "&lt;5&gt;" and ends with "&lt;/5&gt;", and
    ''' countError becomes 6.
    ''' </summary>
    Public Shared Function ErrorDetails(ByVal globalError As Exception) As String
        ' forms error details into the friendly string that is suitable for displaying
        Dim msg As String = globalError.Message.ToString & Environment.NewLine
        If globalError.InnerException IsNot Nothing Then
            msg &= "InnerError: " & globalError.InnerException.ToString()
        End If

        Dim errText As String = globalError.GetType().ToString()

        Dim retVal As String = "<" & countError & ">" & msg & vbCrLf & "Base = " & errText & vbCrLf
        Dim strStack As String = globalError.StackTrace.ToString()
        ' IndexOf gives -1 when the trace has no ":line " part, i.e. no line numbers are
        ' available; the raw trace is then appended instead of being parsed.
        If strStack.IndexOf(":line ") <= 1 Then
            ' countError is advanced first and the closing tag uses countError - 1, so the closing
            ' number equals the opening one.
            countError += 1
            retVal &= vbCrLf & "<StackTrace/>" & "Stack = " & globalError.StackTrace & "</" & (countError - 1) & ">"
            Return retVal
        End If
        ' A trace line of another shape makes the substring calls throw. The Catch then adds a
        ' fixed note and countError is not advanced, so that result has no closing tag.
        Try
            ' The last line of the trace is the frame farthest from the throw point.
            Dim strArray() As String = Split(globalError.StackTrace.ToString, vbCrLf)
            Dim index As Integer = strArray.Length - 1
            Dim i1 As Integer = strArray(index).LastIndexOf(" in ")
            Dim i2 As Integer = strArray(index).LastIndexOf(":")
            Dim strModule As String = strArray(index).Substring(i1 + 4, i2 - i1 - 4)
            ' Skips ":line" and keeps the rest, which is " 42" in the example, leading space
            ' included.
            Dim strLine2 As String = strArray(index).Substring(i2 + 5)

            i1 = strArray(index).IndexOf("(")
            ' Text from index 1 up to the first "(" is "  at A.B.Run" in the example; the part
            ' after its last "." gives the procedure name "Run".
            Dim strLine1 As String = strArray(index).Substring(1, i1 - 1)
            i1 = strLine1.LastIndexOf(".")
            Dim strProced As String = strLine1.Substring(i1 + 1)

            retVal &= vbCrLf & "<StackTrace/>"
            retVal &= "Stack = Module = " & strModule & vbCrLf & "Procedure = " & strProced & vbCrLf & "Line = " & strLine2
            countError += 1
            retVal &= "</" & (countError - 1) & ">"
        Catch
            retVal &= vbCrLf & " не могу получить более детальное описание ошибки в ErrorDetails!"
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Main entry for reporting. It resets the cursor and switches appConfigFile to appConfig, so
    ''' every sink below reads that file. It then shows a non-modal ErrorForm holding the message
    ''' and sends the message to the RSS, cyclic, plain and event sinks in that order. message must
    ''' not be Nothing, since its Length is read first.
    ''' </summary>
    Public Sub ShowWriteError(ByVal message As String, ByVal appConfig As String, Optional ByVal messageType As Constants.MessageType = Constants.MessageType.Errors, Optional ByVal showMsg As Boolean = True, Optional ByVal isTop As Boolean = False, Optional ByVal isMsgBox As Boolean = True)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Me.appConfigFile = appConfig

        If showMsg AndAlso message.Length <> 0 Then
            Dim ef As New ErrorForm
            ef.ClipboardMsg = message
            ef.TopMost = isTop
            ef.Show()
        End If

        ' Each sink has its own empty Catch, so a failing sink is skipped and the remaining sinks
        ' still run.
        Try
            Try
                WriteToRSS(message, messageType)
            Catch
            End Try

            Try
                WriteToCyclicLog(message, messageType)
            Catch
            End Try

            Try
                WriteToLog(message, messageType)
            Catch
            End Try

            Try
                WriteToEvent(message, messageType)
            Catch
            End Try
        Catch g As Exception
            If isMsgBox Then MsgBox(message & vbCrLf & vbCrLf & FixIt.ErrorDetails(g))
        Finally
            message = Nothing
            ' The config path is also handed to Wrapper.appConfigFile, even when a sink failed.
            Wrapper.appConfigFile = appConfig
        End Try
    End Sub

    Private Sub WriteToRSS(ByVal message As String, Optional ByVal messageType As Constants.MessageType = Constants.MessageType.Errors)
        ' The message type is tested against the bitmask in "RSSMessageTypeLevel". With level 6, a
        ' type whose value is 2 gives 6 And 2 = 2 and is written, while a type whose value is 1
        ' gives 0 and is skipped. A missing level reads as 0 and blocks every type, and "RSS" must
        ' be exactly "True".
        If message.Length <> 0 AndAlso (GetValueFromAppConfig("RSS") = CStr(True)) AndAlso (CLng(GetValueFromAppConfig("RSSMessageTypeLevel")) And messageType) Then
            ' to RSS_object
            ' если у нас задействована передача сообщений в RSS, то нам нужен rssFile.xml
            ' стоим его в @CurrentDirectory@ или в директории с этим ехе-шником.
            ' 
            ' has 1 parameter. Format - bool. True write items to RSSFile.
            ' 
            ' параметры
            Dim cr As Char = Microsoft.VisualBasic.ControlChars.Cr
            Dim lf As Char = Microsoft.VisualBasic.ControlChars.Lf
            Dim postfix As String = cr & lf
            ' This added break is turned into "<br>" along with every other CR LF below, so line
            ' breaks survive in the HTML description.
            message = message & postfix
            Try
                Dim r1 As New XML.Rss(GetValueFromAppConfig("RssFileNamer"), GetValueFromAppConfig("RSSfeedTitle"), GetValueFromAppConfig("RSSfeedLink"), GetValueFromAppConfig("RSSfeedDescription"))
                Dim it As XML.RssItem = r1.AddItem(GetValueFromAppConfig("RSSitemTitle") & " " & messageType.ToString(), GetValueFromAppConfig("RSSitemLink"), False)
                ' The description carries the long date and time, the USERNAME environment value
                ' and the message.
                it.Description = DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString & " user: " & FilesAndDir.GetEnvironmentInfo("USERNAME", "") & "<br>" & message.Replace(cr & lf, "<br>")
                it.Author = GetValueFromAppConfig("RSSAuthor")
                it.PubDate = (System.DateTime.Now.ToUniversalTime()).ToString
                it.Guid = ""
                ' The same "RssFileNamer" path goes to the constructor and to AddToRssFile,
                ' together with the converted "RSSFileSize" value.
                r1.AddToRssFile(GetValueFromAppConfig("RssFileNamer"), CInt(GetValueFromAppConfig("RSSFileSize")))
                r1 = Nothing
            Catch gError As Exception
                ' Errors here are shown in a message box and not rethrown, so ShowWriteError never
                ' sees them.
                MsgBox("Ошибка в WriteToRSS EvlevikLC.Exe" & vbCrLf & _
                  "Точные данные об ошибке находятся ниже" & vbCrLf & _
                  FixIt.ErrorDetails(gError))
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Writes to the cyclic file only when the message is non-empty, "CyclicLog" is exactly "True"
    ''' and the type passes the "CyclicMessageTypeLevel" bitmask. A missing mask reads as 0 and
    ''' blocks every type.
    ''' </summary>
    Private Sub WriteToCyclicLog(ByVal message As String, Optional ByVal messageType As Constants.MessageType = Constants.MessageType.Errors)
        If message.Length = 0 Then
            Exit Sub
        End If

        If GetValueFromAppConfig("CyclicLog") <> CStr(True) Then
            Exit Sub
        End If

        If ((CLng(GetValueFromAppConfig("CyclicMessageTypeLevel"))) And CLng(messageType)) = 0 Then Exit Sub

        Dim cyclicLogPosition As String
        Dim cyclicLogName As String
        Dim CyclicLogFileSize As String
        Dim CurrentDomain As AppDomain = AppDomain.CurrentDomain

        Try
            cyclicLogPosition = GetValueFromAppConfig("CyclicLogPosition")
            cyclicLogName = GetValueFromAppConfig("CyclicLogFileName")
            CyclicLogFileSize = GetValueFromAppConfig("CyclicLogFileSize")

            If cyclicLogName Is Nothing OrElse cyclicLogName.Length = 0 Then
                ' Default path: the APPDATA folder, the AppDomain friendly name without extension,
                ' a Logs folder, then the product name made file-safe followed by "_.log".
                cyclicLogName = FilesAndDir.GetEnvironmentInfo("APPDATA", "") & "\" & System.IO.Path.GetFileNameWithoutExtension(CurrentDomain.FriendlyName) & "\Logs\" & Helper.Strings.SafeFileName(System.Windows.Forms.Application.ProductName) & "_.log"
            End If

            ' The position is read from and written back to the config after every entry, so it
            ' survives restarts; a missing position or size reads as 0.
            cyclicLogPosition = CStr(WriteToCyclicLog(cyclicLogName, message, messageType, CInt(cyclicLogPosition), CInt(CyclicLogFileSize)))
            SaveValueToAppConfig("CyclicLogPosition", cyclicLogPosition, "String", "")
        Catch globError As Exception
            Throw New Exception("Ошибка в WriteToCyclicLog (Записываем сообщение в циклический журнал)" & vbCrLf & _
              "данные в момент ошибки" & vbCrLf & _
              "message(Сообщение для записис в журнал) = " & message.ToString & vbCrLf & _
              "messageType(Тип сообщения записываемого в лог) = " & messageType.ToString & vbCrLf & _
              vbCrLf & vbCrLf & FixIt.ErrorDetails(globError))
        End Try
    End Sub

    ''' <summary>
    ''' Overridable so a subclass can replace the plain-file sink. Unlike the other sinks it is on
    ''' unless "Log" is exactly "False", so a missing key still enables it.
    ''' </summary>
    Protected Overridable Sub WriteToLog(ByVal message As String, Optional ByVal messageType As Constants.MessageType = Constants.MessageType.Errors)
        If message.Length = 0 Then
            Exit Sub
        Else
            Dim CurrentDomain As AppDomain = AppDomain.CurrentDomain
            If GetValueFromAppConfig("Log") <> CStr(False) Then
                Try
                    ' A missing mask reads as 0 and skips the write. A mask that fails to convert
                    ' throws, the empty Catch swallows that, and the message is then written for
                    ' every type.
                    If (CLng(GetValueFromAppConfig("LogMessageTypeLevel")) And CLng(messageType)) = 0 Then Exit Sub
                Catch
                End Try

                Dim LogName As String
                Dim LogFileSize As Integer
                Try
                    LogName = GetValueFromAppConfig("LogFileName")
                    If LogName Is Nothing OrElse LogName.Length = 0 Then
                        ' Default path: the user's documents folder, the AppDomain name with up to
                        ' two extensions removed ("app.vshost.exe" becomes "app"), a Logs folder,
                        ' then the product name made file-safe plus ".log".
                        LogName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileNameWithoutExtension(CurrentDomain.FriendlyName))) & "\Logs\" & Helper.Strings.SafeFileName(System.Windows.Forms.Application.ProductName) & ".log"
                    End If
                    FixIt.WriteMessage(LogName, message, messageType)
                    Try
                        ' 500000 applies when the key is missing or its value fails to convert.
                        LogFileSize = CInt(If(GetValueFromAppConfig("LogFileSize"), "500000"))
                    Catch e As Exception
                        LogFileSize = 500000
                    End Try

                    ' The size is checked after writing, so the entry that crosses LogFileSize
                    ' ends up in the ".bak" file and the next entry starts a new log.
                    If CInt(FilesAndDir.GetFileSize(LogName)) > LogFileSize Then
                        FilesAndDir.MoveFile(LogName, LogName & ".bak")
                        FilesAndDir.FileDelete(LogName, "")
                    End If
                Catch globerr As Exception
                    Throw New Exception(FixIt.ErrorDetails(globerr))
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes to the Windows event log named after the product only when "Event" is exactly "True"
    ''' and the type passes "EventMessageTypeLevel". A missing mask reads as 0 and blocks every
    ''' type.
    ''' </summary>
    Private Sub WriteToEvent(ByVal message As String, Optional ByVal messageType As Constants.MessageType = Constants.MessageType.Errors)
        If message.Length = 0 OrElse GetValueFromAppConfig("Event") <> CStr(True) Then Exit Sub
        If ((CLng(GetValueFromAppConfig("EventMessageTypeLevel"))) And CLng(messageType)) = 0 Then Exit Sub
        Try
            Dim EventSource As String = GetValueFromAppConfig("EventSource")
            If EventSource = "" Then EventSource = System.Windows.Forms.Application.ProductName
            Dim eventLog As System.Diagnostics.EventLogEntryType
            ' Errors and Failure both map to Error entries; any other type leaves eventLog at its
            ' default value 0.
            Select Case messageType
                Case Constants.MessageType.Errors
                    eventLog = EventLogEntryType.Error
                Case Constants.MessageType.Failure
                    eventLog = EventLogEntryType.Error
                Case Constants.MessageType.Information
                    eventLog = EventLogEntryType.Information
                Case Constants.MessageType.Warning
                    eventLog = EventLogEntryType.Warning
            End Select
            ' A new instance runs the parameterless constructor, which reads the application's own
            ' config. WriteLogEntry uses no instance state, so the instance only serves to make
            ' the call.
            Dim objLog As New FixIt()
            ' Event ids count up from the stored "EventNumbers" value and are saved back, so they
            ' keep increasing across runs; a missing value starts the count at 1.
            Dim eventNumber As Integer = CInt(GetValueFromAppConfig("EventNumbers")) + 1
            objLog.WriteLogEntry(System.Windows.Forms.Application.ProductName, EventSource, message, eventLog, eventNumber, 0)
            SaveValueToAppConfig("EventNumbers", CStr(eventNumber), "String", "")
        Catch globError As Exception
            Throw New Exception("Ошибка в WriteToEvent (Записываем сообщение в циклический журнал)" & vbCrLf & _
              "данные в момент ошибки" & vbCrLf & _
              "message(Сообщение для записис в журнал) = " & message.ToString & vbCrLf & _
              "messageType(Тип сообщения записываемого в лог) = " & messageType.ToString & vbCrLf & _
              vbCrLf & vbCrLf & FixIt.ErrorDetails(globError))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the config file on every call, so a value saved by SaveValueToAppConfig is seen by the
    ''' next read. It returns Nothing when the file or key is missing and "" when reading throws.
    ''' Callers rely on VB treating both as "" in comparisons, and on CInt, CShort and CLng turning
    ''' Nothing into 0.
    ''' </summary>
    Private Function GetValueFromAppConfig(ByVal key As String) As String
        Try
            If Not System.IO.File.Exists(appConfigFile) Then Return Nothing

            Dim settings As New SysaLix.Common.XML.AppSettings(appConfigFile, True, "", "appSettings")
            If Not settings.KeyExists(key) Then Return Nothing

            GetValueFromAppConfig = settings.GetValue(key)
            settings.Dispose()
            settings = Nothing
        Catch
            GetValueFromAppConfig = ""
        End Try
    End Function

    ''' <summary>
    ''' Stores value under key in appSettings with the given type and description; failures are
    ''' rethrown with ErrorDetails text.
    ''' </summary>
    Private Function SaveValueToAppConfig(ByVal key As String, ByVal value As String, Optional ByVal type As String = "String", Optional ByVal description As String = "") As Boolean
        Try
            Dim settings As New SysaLix.Common.XML.AppSettings(appConfigFile, True, "", "appSettings")
            settings.Add(key, value, type, description)
            settings.Dispose()
        Catch glex As Exception
            Throw New Exception(FixIt.ErrorDetails(glex))
        End Try
    End Function

#Region " #Region Process framework log to file"

    ''' <summary>
    ''' Flow log path. If it is empty when WriteFlowMessage runs, it is filled from the config or a
    ''' dated default.
    ''' </summary>
    Public Property processFlowLogFileName() As String
        Get
            Return m_processFlowLogFileName
        End Get
        Set(ByVal Value As String)
            m_processFlowLogFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Same field WriteFlowMessage uses to split and join fields.
    ''' </summary>
    Public Property FlowPocessSeparator() As String
        Get
            Return m_separator
        End Get
        Set(ByVal Value As String)
            m_separator = Value
        End Set
    End Property

    ' Create new file for logging process flow.
    Public Function CreateNewFlowFile(ByVal fileName As String, Optional ByVal isNewFile As Boolean = True, Optional ByVal separator As String = "</fp/>") As String
        ' Chooses the flow file name in this order: the argument, the "processFlowLogFileName"
        ' config value, then APPDATA\Logs\ followed by the product name, a date and
        ' "_ProcessFlow.log". It also makes the separator argument the instance separator, prunes
        ' older flow files and returns the chosen name.
        Try
            m_separator = separator
            ' Nothing from the config means the key is absent; "" means reading failed, which the
            ' length check below handles.
            If fileName = "" Then fileName = GetValueFromAppConfig("processFlowLogFileName")
            If fileName Is Nothing Then fileName = FilesAndDir.GetEnvironmentInfo("APPDATA", "") & "\Logs\" & System.Windows.Forms.Application.ProductName & Helper.Strings.DateYYYYMMDD(".", True) & "_ProcessFlow.log"

            If fileName.Length = 0 Then
                fileName = FilesAndDir.GetEnvironmentInfo("APPDATA", "") & "\Logs\" & System.Windows.Forms.Application.ProductName & Helper.Strings.DateYYYYMMDD(".", True) & "_ProcessFlow.log"
            End If
            Me.processFlowLogFileName = fileName

            ' "LogsFlowNumber" is passed to DeleteOldFiles along with the APPDATA Logs folder and
            ' the product-name pattern; a missing value becomes 0.
            Dim logsFlowNumber As Short = CShort(GetValueFromAppConfig("LogsFlowNumber"))
            FilesAndDir.DeleteOldFiles(FilesAndDir.GetEnvironmentInfo("APPDATA", "") & "\Logs", System.Windows.Forms.Application.ProductName & "*_ProcessFlow.log", logsFlowNumber)
            ' With isNewFile the existing file is moved to ".bak", so WriteFlowMessage starts an
            ' empty file at the same path.
            If isNewFile Then
                If System.IO.File.Exists(fileName) Then
                    FilesAndDir.MoveFile(fileName, fileName & ".bak")
                End If
            End If
            Return fileName
        Catch globError As Exception
            Throw New Exception("Ошибка в Sub CreateNewFlowFile" & vbCrLf & _
              "Данные в момент возникновения ошибки" & vbCrLf & _
              "fileName(Файл в который будут писать события процесса ) = " & fileName.ToString & vbCrLf & _
              "isNewFile(True начинаем новый файлЮ иначе пишем в существующий) = " & isNewFile.ToString & vbCrLf & vbCrLf & _
              FixIt.ErrorDetails(globError))
        End Try
    End Function

    ' write message from process, similar to write message to log file.
    Public Sub WriteFlowMessage(ByVal message As String, Optional ByVal pathCapture As String = "", Optional ByVal isCapture As Boolean = False)
        ' Appends one trace line to the flow file, with fields split on m_separator. Fields 0 and
        ' 1 (a name and a marker such as Start or Stop) stay in front, followed by the clock time,
        ' seconds since midnight, milliseconds and then the remaining fields. Later passes
        ' therefore find the time in fields 3 and 4 and extra data from field 5 on. When isCapture
        ' is set and the path is longer than four characters, a capture thread is started first.
        If isCapture And pathCapture.Length > 4 Then
            WriteFlowMessage("захват изображения в файл = " & pathCapture, "", False)
            startCapture(pathCapture)
        End If

        Dim logFile As System.IO.FileStream = Nothing
        Dim theWriter As System.IO.StreamWriter = Nothing
        Dim sb As New System.Text.StringBuilder

        Try
            ' Path resolution matches CreateNewFlowFile: the field itself, then the config key,
            ' then a dated default under APPDATA.
            If m_processFlowLogFileName Is Nothing OrElse m_processFlowLogFileName = "" Then m_processFlowLogFileName = GetValueFromAppConfig("processFlowLogFileName")
            If m_processFlowLogFileName Is Nothing Then m_processFlowLogFileName = FilesAndDir.GetEnvironmentInfo("APPDATA", "") & "\Logs\" & System.Windows.Forms.Application.ProductName & Helper.Strings.DateYYYYMMDD(".", True) & "_ProcessFlow.log"

            If m_processFlowLogFileName.Length = 0 Then
                m_processFlowLogFileName = FilesAndDir.GetEnvironmentInfo("APPDATA", "") & "\Logs\" & System.Windows.Forms.Application.ProductName & Helper.Strings.DateYYYYMMDD(".", True) & "_ProcessFlow.log"
            End If

            FilesAndDir.CreateDir(System.IO.Path.GetDirectoryName(m_processFlowLogFileName), "")

            logFile = New System.IO.FileStream(m_processFlowLogFileName, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
            theWriter = New System.IO.StreamWriter(logFile)
            theWriter.BaseStream.Seek(0, System.IO.SeekOrigin.End)

            ' Leading and trailing separators are trimmed so the split below does not produce
            ' empty outer fields.
            message = Helper.Strings.Trim(message, m_separator)
            Dim strArr() As String = {""}
            Helper.Strings.Split(message, m_separator, strArr, -1, "")
            ' A message with only one field is not written; the Finally still closes the writer.
            If strArr.GetLength(0) = 1 Then Exit Sub
            ' добавляем текущее время в милисекундах
            sb.Append(strArr(0) & m_separator & strArr(1) & m_separator & DateTime.Now.ToLongTimeString & m_separator & TimeToHHMMSS(DateTime.Now.ToLongTimeString).ToString & m_separator & DateTime.Now.Millisecond)
            ' Example on a 24-hour clock: "Calc(x)</fp/>Start</fp/>note" at 14:03:07.123 becomes
            ' "Calc(x)</fp/>Start</fp/>14:03:07</fp/>50587</fp/>123</fp/>note", where 50587 is
            ' 14*3600 + 3*60 + 7.
            For i As Byte = 2 To strArr.GetUpperBound(0)
                sb.Append(m_separator & strArr(i))
            Next
            theWriter.WriteLine(sb.ToString)
            theWriter.Flush()
            theWriter.Close()
        Catch
        Finally
            Try
                theWriter.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Converts "HH:MM:SS" text to seconds since midnight. Under On Error Resume Next a part that
    ''' is missing or fails to convert counts as 0. Example: "14:03:07" gives 50400 + 180 + 7 =
    ''' 50587.
    ''' </summary>
    Public Shared Function TimeToHHMMSS(ByVal time As String) As Integer
        On Error Resume Next

        Dim TimeArr() As String = time.Split(":")
        Dim HH As Integer = CInt(TimeArr(0)) * 3600
        Dim MM As Integer = CInt(TimeArr(1)) * 60
        Dim SS As Integer = CInt(TimeArr(2))
        Return (HH + MM + SS)

    End Function

    ''' <summary>
    ''' The thread is named after the file path and runs captureWindow, so the caller goes on
    ''' writing the flow line without waiting for the capture.
    ''' </summary>
    Private Sub startCapture(ByVal fileCapture As String)
        Me.pathCapture = fileCapture
        Me.captureThread = New System.Threading.Thread(AddressOf captureWindow)
        captureThread.Name = fileCapture
        captureThread.Start()
    End Sub

    Private Sub captureWindow()
        ' The calling thread must sleeping for a moment so that
        ' the spawaned thread has time to print its message.
        Try
            ' CInt rounds the product: sleepTime 200 waits 300 ms, and sleepTime 3 gives 4.5,
            ' which rounds to 4.
            System.Threading.Thread.Sleep(CInt(sleepTime * 1.5))
            FixIt.WriteCapture(Me.pathCapture)
            ' Aborting the current thread raises ThreadAbortException here, and the Catch prints
            ' the state text "Information from Main." to the console.
            Me.captureThread.Abort("Information from Main.")
            ' кадр получен, можно вернуться...
            Me.captureThread.Join()
        Catch ex As System.Threading.ThreadAbortException
            Console.WriteLine(CStr(ex.ExceptionState))
        End Try
    End Sub

    ' write capture to jpg file
    Public Shared Sub WriteCapture(ByVal pathCapture As String)
        ' Makes sure the target folder exists, then passes the path to a Draw.Picture form through
        ' fileName before calling Show.
        Dim captureForm As New Draw.Picture
        Try
            Dim dir As String = System.IO.Path.GetDirectoryName(pathCapture)
            FilesAndDir.CreateDir(dir, "")
            captureForm.fileName = pathCapture
            captureForm.Show()
        Catch globError As Exception
            Throw New Exception("Ошибка в WriteCapture (Записывает изображение активного окна в файл.)" & vbCrLf & _
              "данные в момент ошибки" & vbCrLf & _
              "pathCapture(Файл, куда будет записано изобраение в формате Jpeg) = " & pathCapture.ToString & vbCrLf & _
              vbCrLf & vbCrLf & FixIt.ErrorDetails(globError))
        Finally
            captureForm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Joins each Start line with the next non-empty line when that line begins with the Start
    ''' line's first field and carries a Stop marker. A call with nothing logged in between thus
    ''' becomes one line with its duration; nested calls are left to findOpenClosedProcess.
    ''' </summary>
    Private Sub findPairAndGlue(ByRef arrList() As String, Optional ByVal separator As String = "|")
        ' идем по строчкам и склеиваем пары строк одного процесса.
        Try
            Dim i1, i2 As Short
            ' Runs only to the third-last index, so the last two elements are never taken as Start
            ' lines.
            For i1 = 0 To arrList.GetUpperBound(0) - 2
                ' IndexOf must be above 0, so the marker has to follow the first field; the
                ' separators on both sides of "Start" keep a value such as "Started" from
                ' matching.
                If arrList(i1).IndexOf(separator & "Start" & separator) > 0 Then
                    Dim parsStr As String = arrList(i1)
                    Dim str As String = ""
                    For i2 = i1 + 1 To arrList.GetUpperBound(0) - 1
                        str = arrList(i2)
                        If str <> "" Then
                            Exit For
                        End If
                    Next
                    Dim temp() As String = {""}
                    Helper.Strings.Split(parsStr, separator, temp, -1, "")
                    parsStr = temp(0)
                    If str.IndexOf(parsStr) = 0 AndAlso str.IndexOf(separator & "Stop" & separator) > 0 Then
                        Dim temp1() As String = {""}
                        Helper.Strings.Split(str, separator, temp1, -1, "")
                        str = temp1(2)
                        ' Field 3 holds seconds since midnight and field 4 milliseconds. Example:
                        ' Start at 50587 s 900 ms and Stop at 50589 s 150 ms give 2 s; since 900 >
                        ' 150 a second is borrowed, giving 1 s and 1000 + 150 - 900 = 250 ms.
                        temp(3) = CStr(Val(temp1(3)) - Val(temp(3)))
                        If Val(temp(4)) > Val(temp1(4)) Then
                            temp(3) -= 1
                            temp(4) = CStr(1000 + Val(temp1(4)) - Val(temp(4)))
                        Else
                            temp(4) = CStr(Val(temp1(4)) - Val(temp(4)))
                        End If
                        ' The Stop line is blanked, and later passes skip empty lines.
                        arrList(i2) = ""
                        ' The rewritten line uses m_separator, not the separator argument, and the
                        ' white colour "(255,255,255)"; getDuration later reads the
                        ' "Продолжительность - ..." text back.
                        arrList(i1) = temp(0) & " - Start = " & "Продолжительность - " & temp(3) & " сек. " & temp(4) & " мсек." & m_separator & getProcessName(temp(0)) & "(255,255,255)"
                        For j As Byte = 5 To temp.GetUpperBound(0)
                            arrList(i1) &= m_separator & temp(j)
                        Next
                        ' Together with the loop's own step, the scan resumes two lines after the
                        ' Start line.
                        i1 += 1
                        Continue For
                    End If
                End If
            Next
        Catch globError As Exception
            Throw New Exception("Ошибка в findPairAndGlue (Идем по строчкам и склеиваем пары строк одного процесса.)" & vbCrLf & _
              "данные в момент ошибки" & vbCrLf & _
              "arrList(Матрица строк) = " & arrList.ToString & vbCrLf & _
              vbCrLf & vbCrLf & FixIt.ErrorDetails(globError))
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites lines that still hold the marker, i.e. Start or Stop lines the earlier passes left
    ''' unpaired, into the layout of paired lines. The result is the first field with the marker and
    ''' clock time, then the process name, the white colour and the fields from 5 on.
    ''' </summary>
    Private Sub EditLineWithOneStart(ByRef arrList() As String, ByVal typeLineFlow As String, Optional ByVal separator As String = "|")
        For i1 As Short = 0 To arrList.GetUpperBound(0) - 1
            If arrList(i1) <> "" AndAlso arrList(i1).IndexOf(separator & typeLineFlow) > 0 Then
                Dim strArr() As String = {""}
                Helper.Strings.Split(arrList(i1), separator, strArr, -1, "")
                Try
                    ' The empty Catch leaves lines with fewer than three fields unchanged instead
                    ' of stopping the pass.
                    arrList(i1) = strArr(0) & " - " & typeLineFlow & " = " & strArr(2) & m_separator & getProcessName(strArr(0)) & "(255,255,255)"
                Catch
                End Try
                For i2 As Byte = 5 To strArr.GetUpperBound(0)
                    arrList(i1) &= m_separator & strArr(i2)
                Next

            End If
        Next

    End Sub

    ' В массиве строки содержащие всю необходимую информацию разделены специальными
    ' символами. Пользователю показываем только описание процедуры, то что в скобках
    Private Sub DeleteNameAndTime(ByRef arrProcess() As String, Optional ByVal separator As String = "</xls/>")
        Try
            For i1 As Short = 0 To arrProcess.GetUpperBound(0) - 1
                If Not (arrProcess(i1) = "" OrElse arrProcess(i1) Is Nothing) Then
                    Dim arr() As String = {""}
                    Helper.Strings.Split(arrProcess(i1), separator, arr, -1, "")
                    Dim regExp As New SysaLix.Common.RegexExp.FindReplace
                    regExp.TextToParse = arr(1)
                    ' The greedy pattern takes everything from the first "(" to the last ")" of
                    ' the Task text. Example: "Calc (Sum totals) - Start = 12:00:01" leaves "Sum
                    ' totals". A Task without parentheses is kept as it is.
                    Dim arrLst As ArrayList = regExp.GetMatchArrayList("\(.*\)", False, SysaLix.Common.RegexExp.FindReplace.regexExpOptions.CMSWC, False)
                    If arrLst.Count >= 1 Then
                        arr(1) = CStr(arrLst.Item(0))
                        arr(1) = arr(1).Trim("(").Trim(")")
                        arr(1) = arr(1).Trim
                        arrProcess(i1) = ""
                        ' The row is rebuilt with a separator after every field, so it gains a
                        ' trailing separator.
                        For i2 As Short = 0 To arr.GetUpperBound(0)
                            arrProcess(i1) &= arr(i2) & separator
                        Next
                    End If
                End If
            Next
        Catch globError As Exception
            Throw New Exception("Ошибка в DeleteNameAndTime (Оставляем только описание процедуры, т.е. то что в скобках)" & vbCrLf & _
              "данные в момент ошибки" & vbCrLf & _
              "arrProcess(Матрица событий вызовов/завершений процедур) = " & arrProcess.ToString & vbCrLf & _
              vbCrLf & vbCrLf & FixIt.ErrorDetails(globError))
        End Try
    End Sub

    ''' <summary>
    ''' Removes the literal text "&lt;роль-?&gt;" from each line except the last array element.
    ''' </summary>
    Private Sub deleteUndefinedRole(ByRef arrList() As String, Optional ByVal separator As String = "</fp/>")
        For i1 As Short = 0 To arrList.GetUpperBound(0) - 1
            If arrList(i1) <> "" Then arrList(i1) = arrList(i1).Replace("<роль-?>", "")
        Next
    End Sub

    ''' <summary>
    ''' Blanks every line whose first field lacks "(*". It runs before any pairing, so only marked
    ''' calls take part.
    ''' </summary>
    Private Sub keepFlowBusinessOnly(ByRef arrList() As String, Optional ByVal separator As String = "</fp/>")
        For i1 As Short = 0 To arrList.GetUpperBound(0) - 1
            If arrList(i1) <> "" Then
                Dim str As String = arrList(i1)
                Dim temp() As String = {""}
                Helper.Strings.Split(str, separator, temp, -1, "")
                If temp(0).IndexOf("(*") = -1 Then arrList(i1) = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves the text after "&lt;/remarks/&gt;" in field 2 into the description in field 0, just
    ''' before ") - Start = ", and keeps the text before the tag as the new third field; fields
    ''' after 2 are dropped. At this stage field 2 is the first extra field of the original flow
    ''' message.
    ''' </summary>
    Private Sub moveRemarksToDescription(ByRef arrList() As String, Optional ByVal separator As String = "</fp/>")
        Try
            For i1 As Short = 0 To arrList.GetUpperBound(0) - 1
                If arrList(i1) <> "" Then
                    Dim str As String = arrList(i1)
                    Dim temp() As String = {""}
                    Helper.Strings.Split(str, separator, temp, -1, "")
                    If temp.GetUpperBound(0) >= 2 AndAlso Not temp(2) Is Nothing Then
                        Dim br() As String = {""}
                        Helper.Strings.Split(temp(2), "</remarks/>", br, -1, "")
                        Dim brr As String = ""
                        Dim frr As String = ""
                        ' Without a "</remarks/>" part both pieces are empty, so an empty tag is
                        ' still inserted and the line ends with an empty third field.
                        If br Is Nothing OrElse br.GetUpperBound(0) <= 0 Then
                            brr = ""
                            frr = ""
                        Else
                            brr = br(1)
                            frr = br(0)
                        End If
                        arrList(i1) = temp(0).Replace(") - Start = ", "</remarks/>" & brr & ") - Start = ") & _
                          m_separator & temp(1) & _
                          m_separator & frr
                    End If
                End If
            Next
        Catch globError As Exception
            Throw New Exception("Ошибка в moveRemarksToDescription (Поле </remarks/> переносим в Описание)" & vbCrLf & _
              "данные в момент ошибки" & vbCrLf & _
              "arrList(Матрица событий вызовов/завершений процедур) = " & arrList.ToString & vbCrLf & _
              "separator(Разделитель полей в матрице процессов) = " & separator.ToString & vbCrLf & _
              vbCrLf & vbCrLf & FixIt.ErrorDetails(globError))
        End Try
    End Sub

    ''' <summary>
    ''' Pairs each Stop line with the nearest earlier unrewritten Start line that has the same first
    ''' field, so nested calls, including recursive calls of the same name, close innermost first.
    ''' Both lines get the next colour from the "shapeColors" list. The Start line keeps its clock
    ''' time, and the Stop line gets the duration text that getDuration later reads.
    ''' </summary>
    Private Sub findOpenClosedProcess(ByRef arrList() As String, Optional ByVal separator As String = "|")
        ' найдем начало и кончание процессов
        ' с цветовой гаммой заданных в настройках.
        ' @shapeColor = color.FromArgb(255, 134, 199, 255)

        Try
            Dim i1, i2 As Short
            ' The "shapeColors" value is split on "|" into the list that getShapeColor cycles
            ' through.
            Dim arrShapesColors() As String = Helper.Strings.FillArrayByKey(appConfigFile, "shapeColors", "|")

            For i1 = 0 To arrList.GetUpperBound(0)
                Dim parsStr As String = arrList(i1)

                ' до end от begin в сторону 1, в рамках индекса от 1 к 0.
                ' начинаем движение от индекса бегинов. это движение по строчкам вспять.

                ' если я не ошибаюсь, то это сборка, как исходного, так и вызываемого процесса.
                If parsStr.IndexOf(separator & "Stop") > 0 Then
                    ' The Stop line's fields, as written by WriteFlowMessage: 0 name, 1 marker, 2
                    ' clock time, 3 seconds since midnight, 4 milliseconds, then extra data from 5
                    ' on.
                    Dim stopArr() As String = {""}
                    Helper.Strings.Split(parsStr, separator, stopArr, -1, "")
                    For i2 = i1 - 1 To 0 Step -1
                        Dim parsVsp1 As String = arrList(i2)
                        If parsVsp1.IndexOf(separator & "Start") > 0 Then
                            Dim tempArr() As String = {""}
                            Helper.Strings.Split(parsVsp1, separator, tempArr, -1, "")
                            ' A rewritten Start line no longer has the marker right after a
                            ' separator, so it is not matched again by a later Stop line.
                            If tempArr(0) = stopArr(0) Then

                                ' сами начала и концы.
                                ' считаем duration

                                Dim strColor As String = getShapeColor(arrShapesColors)

                                ' Uses the same borrow rule as findPairAndGlue, with the seconds
                                ' held in a Short.
                                Dim duratS As Short = CShort((Val(stopArr(3)) - Val(tempArr(3))))
                                Dim duratM As Short
                                If Val(tempArr(4)) > Val(stopArr(4)) Then
                                    duratS -= 1
                                    duratM = CShort((1000 + Val(stopArr(4)) - Val(tempArr(4))))
                                Else
                                    duratM = CShort((Val(stopArr(4)) - Val(tempArr(4))))
                                End If
                                ' The process name comes from the whole Stop line: the text before
                                ' m_splitter.
                                arrList(i2) = tempArr(0) & " - Start = " & tempArr(2) & separator & getProcessName(arrList(i1)) & strColor
                                For j As Byte = 5 To tempArr.GetUpperBound(0)
                                    arrList(i2) &= m_separator & tempArr(j)
                                Next

                                ' покрутились добавили.
                                arrList(i1) = stopArr(0) & " - " & stopArr(1) & " " & stopArr(2) & " Продолжительность - " & duratS.ToString & " сек. " & duratM.ToString & _
                                  " мсек." & separator & getProcessName(arrList(i1)) & strColor
                                ' Extra fields are joined with m_separator while the first join
                                ' uses separator; by default the caller passes "</fp/>" for both.
                                For j As Byte = 5 To stopArr.GetUpperBound(0)
                                    arrList(i1) &= m_separator & stopArr(j)
                                Next
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next
        Catch globError As Exception
            Throw New Exception("Ошибка в Sub findOpenClosedProcess" & vbCrLf & _
             "Данные в момент возникновения ошибки" & vbCrLf & _
             "arrList(Матрица событий вызовов/завершений процедур) = " & arrList.ToString & vbCrLf & _
             "separator(Разделитель в строках матрицы) = " & separator.ToString & vbCrLf & vbCrLf & _
             FixIt.ErrorDetails(globError))
        End Try
    End Sub

    ''' <summary>
    ''' Works on the table from CreateProcess, where field 0 is the step number, 1 the task, 2 the
    ''' next step, 3 the owner and 4 the step type. The merged line is rebuilt from fields 0 to 4
    ''' only.
    ''' </summary>
    Private Sub findAllClosedProcess(ByRef arrList() As String, Optional ByVal separator As String = "|")

        Try
            ' For each line with a duration, later duration lines of the same process that are not
            ' Stop lines are folded in: their next step is added after a comma to field 2, they are
            ' blanked, and the nearest earlier line naming them in a field is renamed to this
            ' line's first field.
            For i1 As Short = 0 To arrList.GetUpperBound(0) - 1
                Dim parsStr As String = arrList(i1)
                If parsStr Is Nothing OrElse parsStr.IndexOf("Продолжительность ") <= 0 Then Continue For
                Dim strArr1() As String = {""}
                Helper.Strings.Split(arrList(i1), separator, strArr1, -1, "")
                ' The process name is the task text before m_splitter; a later line matches when
                ' that name appears after its start.
                Dim processName As String = getProcessName(strArr1(1))
                For i2 As Short = i1 + 1 To arrList.GetUpperBound(0) - 1
                    Dim parsVsp As String = arrList(i2)
                    If parsVsp Is Nothing OrElse parsVsp.IndexOf("Продолжительность ") <= 0 OrElse parsVsp.IndexOf(processName) <= 0 OrElse parsVsp.IndexOf("Stop") <> -1 Then Continue For
                    Dim strArr2() As String = {""}
                    Helper.Strings.Split(arrList(i2), separator, strArr2, -1, "")
                    Dim laterNextStep As String = strArr2(2)
                    Dim laterStep As String = strArr2(0)
                    ' Split again each time because the line was rewritten by the previous match.
                    ' Example: steps 3 and 7 of one process, with step 7 pointing to 8. Step 3's
                    ' next step "4" becomes "4,8", step 7 is blanked, and the nearest earlier line
                    ' with a field "7" gets "3" instead.
                    Helper.Strings.Split(arrList(i1), separator, strArr1, -1, "")
                    arrList(i2) = ""
                    arrList(i1) = strArr1(0) & separator & strArr1(1) & separator & strArr1(2) & "," & laterNextStep & separator & strArr1(3) & separator & strArr1(4)
                    For i3 As Short = i2 - 1 To 0 Step -1
                        If arrList(i3) Is Nothing OrElse arrList(i3) = "" OrElse arrList(i3).IndexOf(separator & laterStep & separator) <= 0 Then Continue For
                        arrList(i3) = arrList(i3).Replace(separator & laterStep & separator, separator & strArr1(0) & separator)
                        Exit For
                    Next
                Next
            Next
        Catch globError As Exception
            Throw New Exception("Ошибка в Sub findAllClosedProcess" & vbCrLf & _
             "Данные в момент возникновения ошибки" & vbCrLf & _
             "arrList(Матрица событий вызовов/завершений процедур) = " & arrList.ToString & vbCrLf & _
             "separator Разделитель полей в строке = " & separator & vbCrLf & vbCrLf & _
             FixIt.ErrorDetails(globError))
        End Try
    End Sub

    'Сшиваем одноцветные процессы, т.е. дабавляем длительность дочерних процессов к родительским
    Private Sub glueOneColourProcess(ByRef arrList() As String, Optional ByVal separator As String = "</xls/>") 'XLS separator
        Dim i1, i2, i3 As Short
        Dim arrColumn() As String = {""}
        Try
            ' A closed child line is merged into the nearest earlier line containing its field 3:
            ' the child's next step is appended to that line's field 2 after a comma, the child
            ' line is blanked, and lines between them that name the child's step get the parent's
            ' step instead.
            For i1 = 0 To arrList.GetUpperBound(0) - 1
                Dim parsStr As String = arrList(i1)
                ' Only closed lines qualify: they must contain "- Stop" and the duration text
                ' written by findOpenClosedProcess, both past index 1.
                If parsStr Is Nothing OrElse parsStr.IndexOf("- Stop") <= 1 OrElse parsStr.IndexOf("Продолжительность - ") <= 1 Then Continue For
                Helper.Strings.Split(arrList(i1), separator, arrColumn, -1, "")
                ' Field 3 is the owner column, which holds the process name plus its colour, so
                ' the search looks for the nearest earlier line with the same name and colour.
                Dim childOwner As String = arrColumn(3)
                For i2 = i1 - 1 To 0 Step -1
                    If arrList(i2) Is Nothing OrElse arrList(i2).IndexOf(childOwner) <= 1 Then Continue For
                    Dim childStep As String = arrColumn(0)
                    Dim childNextStep As String = arrColumn(2)
                    ' childStep and childNextStep are read before arrColumn is split again with
                    ' the parent line; after that split arrColumn(0) is the parent's step, which
                    ' is used below.
                    Helper.Strings.Split(arrList(i2), separator, arrColumn, -1, "")
                    Dim parentNextStep As String = arrColumn(2)
                    arrList(i1) = ""
                    arrList(i2) = arrList(i2).Replace(separator & parentNextStep & separator, separator & parentNextStep & "," & childNextStep & separator)
                    For i3 = i2 + 1 To i1 - 1
                        If arrList(i3) IsNot Nothing Then arrList(i3) = arrList(i3).Replace(separator & childStep & separator, separator & arrColumn(0) & separator)
                    Next
                    Exit For
                Next
            Next
        Catch globError As Exception
            Throw New Exception("Ошибка в Sub findAllClosedProcess" & vbCrLf & _
             "Данные в момент возникновения ошибки" & vbCrLf & _
             "arrList(Матрица событий вызовов/завершений процедур) = " & arrList.ToString & vbCrLf & _
             "separator Разделитель полей в строке = " & separator & vbCrLf & vbCrLf & _
             FixIt.ErrorDetails(globError))
        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Turns the flow lines into rows under an 11-column header joined by "&lt;/xls/&gt;". Each row
    ''' holds the step number, the first field as Task, the next step number, the second field as
    ''' Owner, the step type, the duration, then the remaining fields. Blank input lines are skipped
    ''' but keep their slot, so the result holds Nothing where they were.
    ''' </summary>
    Private Function CreateProcess(ByVal arrList() As String, Optional ByVal separator As String = "</xls/>") As String()
        'XLS separator
        Dim i1 As Short
        Dim iStep As Short = 1
        Try
            Dim strCaption As String = "Step" & "</xls/>" & "Task" & "</xls/>" & "Next Step" & "</xls/>" & _
              "Owner" & "</xls/>" & "Step Type" & "</xls/>" & "Duration (Days)" & "</xls/>" & _
              "Comments" & "</xls/>" & "Hyperlink" & "</xls/>" & "Hyperlink Name" & "</xls/>" & _
              "Connectors Comments" & "</xls/>" & "Size"
            Dim i2 As Byte
            Dim result() As String
            ' One slot more than the input, for the header row, which shifts each line i1 to
            ' result(i1 + 1).
            ReDim result(0 To arrList.GetUpperBound(0) + 1)
            result(0) = strCaption
            For i1 = 0 To arrList.GetUpperBound(0) - 1
                If arrList(i1) = "" Then Continue For
                Dim parsStr() As String = {""}
                ' Input lines are split with m_separator; separator here is only the output
                ' separator.
                Helper.Strings.Split(arrList(i1), m_separator, parsStr, -1, "")
                ' The rows at index 0 and at the last index scanned get type "End" when they are
                ' not blank; all other rows start as "Process".
                If i1 = 0 Or i1 = arrList.GetUpperBound(0) - 1 Then
                    result(i1 + 1) = iStep.ToString & separator & parsStr(0) & separator & CStr(iStep + 1) & separator & parsStr(1) & separator & "End" & separator & getDuration(parsStr(0))
                    For i2 = 2 To parsStr.GetUpperBound(0)
                        result(i1 + 1) &= separator & parsStr(i2)
                    Next
                    iStep += 1
                    Continue For
                End If

                ' Step numbers count only written rows, and Next Step is always the following
                ' number, so the steps form a chain 1, 2, 3 and so on. Example: the third written
                ' row for a 1 s 250 ms call reads
                ' "3</xls/>task</xls/>4</xls/>owner</xls/>Process</xls/>1,250".
                result(i1 + 1) = iStep.ToString & separator & parsStr(0) & separator & CStr(iStep + 1) & separator & parsStr(1) & separator & "Process" & separator & getDuration(parsStr(0))
                ' предварительное решение вопроса заполнения поля StepTipe включением неормального определения этого типа process,decision,document...
                ' поправляем указатели шага - Decision в файле FlowLog_3_Page_(1 of 1).csv
                If (result(i1 + 1).IndexOf(" StartIf ") > 0) Then result(i1 + 1) = result(i1 + 1).Replace(separator & "Process", separator & "Decision")
                ' A " StartIf " line becomes a Decision step, and its marker is shown as plain
                ' Start.
                If (result(i1 + 1).IndexOf(" StartIf ") > 0) Then result(i1 + 1) = result(i1 + 1).Replace("StartIf", "Start")

                For i2 = 2 To parsStr.GetUpperBound(0)
                    result(i1 + 1) &= separator & parsStr(i2)
                Next
                iStep += 1
            Next
            Return result
        Catch globError As Exception
            Throw New Exception("Ошибка в Function CreateProcess" & vbCrLf & _
             "Данные в момент возникновения ошибки" & vbCrLf & _
             "arrList(Матрица событий вызовов/завершений процедур) = " & arrList.ToString & vbCrLf & vbCrLf & _
             FixIt.ErrorDetails(globError))
        End Try
    End Function

    ''' <summary>
    ''' Reads the duration text written by the pairing passes and returns seconds and milliseconds
    ''' joined by a comma: "Продолжительность - 1 сек. 250 мсек." gives "1,250", and "0 сек. 0
    ''' мсек." gives "0". Lines without that text, or where parsing throws, give "0".
    ''' </summary>
    Private Function getDuration(ByVal input As String) As String
        Try
            If input.IndexOf("Продолжительность - ") >= 0 Then
                input = input.Substring(input.IndexOf("Продолжительность - ") + "Продолжительность - ".Length)
                input = input.Substring(0, input.IndexOf(" мсек.") + " мсек.".Length)
                Return input.Replace(" сек. ", ",").Replace(" мсек.", "").Replace("0,0", "0")
            Else
                Return CStr(0)
            End If
        Catch
            Return CStr(0)
        End Try
    End Function

    ' извлечение наименования процесса из его описания.
    Private Function getProcessName(ByVal owner As String) As String
        On Error Resume Next
        Dim indexOf As Integer = owner.IndexOf(m_splitter)
        If indexOf >= 0 Then
            ' т.е. принадлежит обычной роли.
            Return owner.Substring(0, indexOf)
        End If
        Return ""
    End Function

    ' читаем наш массив и определяем text string цвета прямоугаолника,
    ' который будет иметь значение аттрибута [shape color].
    ' текст будет написан внутри.

    ' а также присваиваем цвет нашей текущей фигуре
    Private Function getShapeColor(ByVal arrShapesColors() As String) As String
        Try
            getShapeColor = arrShapesColors(colorCount)
            colorCount += 1

            If colorCount > arrShapesColors.GetLength(0) - 1 Then
                colorCount = 0
            End If
        Catch globError As Exception
            Throw New Exception("Ошибка в Function getShapeColor" & vbCrLf & _
             "Данные в момент возникновения ошибки" & vbCrLf & _
             "arrShapesColors(Матрица цветов) = " & arrShapesColors.ToString & vbCrLf & vbCrLf & _
             FixIt.ErrorDetails(globError))
        End Try
    End Function

    '''*****************************************************
    ''' ;CreateArrayBusinessProcess
    ''' <summary>
    ''' ;Создает матрицу процесса из файла
    ''' </summary>
    ''' <param name="fileName">Полное имя excel файла</param>
    ''' <param name="sheetName">Имя листа в  Excel</param>
    ''' <param name="separator">разделитель полей в строках матрицы процессов</param>
    ''' <param name="isStyle">Применить стиль к таблице или нет</param>
    ''' <remarks>no</remarks>
    '''*****************************************************
    Public Sub CreateArrayBusinessProcess(ByVal fileName As String, Optional ByVal sheetName As String = "Процесс", Optional ByVal separator As String = "</fp/>", Optional ByVal isStyle As Boolean = True, Optional ByVal splitter As String = "(", Optional ByVal isFindAllClosedProcess As Boolean = True, Optional ByVal isDeleteNameTime As Boolean = False, Optional ByVal isKeepFlowBusinessOnly As Boolean = False, Optional ByVal isAddRemarks As Boolean = False)

        ' Set first because getProcessName, used by the passes below, cuts names at this text.
        m_splitter = splitter

        Try
            ' Reads the file named by processFlowLogFileName, so a constructor, CreateNewFlowFile
            ' or WriteFlowMessage must have set that path first.
            Dim arr() As String = FilesAndDir.FileToArray(m_processFlowLogFileName, vbCrLf, FilesAndDir.Codes.DEFAULT)
            ' Runs before any pairing, with its default "</fp/>" separator.
            If isKeepFlowBusinessOnly Then keepFlowBusinessOnly(arr)

            'Удаляем <роль-?> только здесь т.к. при удаленнии его в FlowProcess.vb пропадают
            '<remarks/> полей.

            'Меняем </remarks/> в Description этому способствует добавление разделителя 
            '</fp/> в поле description
            findPairAndGlue(arr, separator)
            ' The passes run in a fixed order because each one looks for text the previous one
            ' wrote. Adjacent pairs come first, then nested pairs with colours, then leftover
            ' single Start and Stop lines, so each line is rewritten once.
            findOpenClosedProcess(arr, separator)
            'Удаляем и записываем в Log незаконченные процессы
            EditLineWithOneStart(arr, "Start", separator)
            ' Unpaired Stop lines are searched with m_separator, the separator the flow file was
            ' written with, while Start lines use the caller's separator.
            EditLineWithOneStart(arr, "Stop", m_separator)
            'нельзя убирать <remarks/>
            If isAddRemarks Then moveRemarksToDescription(arr)
            deleteUndefinedRole(arr, separator) 'Undefined role need to remove before creating process. It is not able to create process for undefined role.
            ' From here on the rows use "</xls/>" and the table layout, which
            ' glueOneColourProcess, findAllClosedProcess and DeleteNameAndTime expect through
            ' their default separators.
            Dim arr1() As String = CreateProcess(arr)
            glueOneColourProcess(arr1)
            If isFindAllClosedProcess Then findAllClosedProcess(arr1, "</xls/>")
            If isDeleteNameTime Then DeleteNameAndTime(arr1)
            ' The finished rows, header first, are written to fileName.
            FilesAndDir.ArrayToFile(fileName, arr1)

        Catch globError As Exception
            Throw New Exception("Ошибка в Sub CreateExcelBusinessProcess" & vbCrLf & _
              "Данные в момент возникновения ошибки" & vbCrLf & _
              "arrList(Матрицу связи процессов) = " & arrList.ToString & vbCrLf & _
              "fileName(Полное имя excel файла) = " & fileName.ToString & vbCrLf & _
              "sheetName(Имя листа в  Excel) = " & sheetName.ToString & vbCrLf & _
              "separator(разделитель полей в строках матрицы процессов) = " & separator.ToString & vbCrLf & _
              "isStyle(Применить стиль к таблице или нет) = " & isStyle.ToString & vbCrLf & vbCrLf & _
              FixIt.ErrorDetails(globError))
        End Try
    End Sub


    Public Enum FilterSearch
        None = 0
        Comment = 1
    End Enum
#End Region


End Class
End Namespace
