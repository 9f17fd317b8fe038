Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Forms
Imports SysaLix.Common
Imports SysaLix.Common.Logger
Imports Xunit

''' <summary>
''' This class sets the shared Wrapper.appConfigFile and process environment variables. The
''' "Wrapper" collection keeps it from running in parallel with LicenseTests.
''' </summary>
<Collection("Wrapper")>
Public Class LoggingTests

    ''' <summary>A fresh folder under the temp path.</summary>
    Friend Shared Function NewDir() As String
        ' The "N" format gives 32 hex digits without hyphens, so each call makes a new folder
        ' name.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "sec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Writes an app .config with an XML comment and the given key/value pairs.</summary>
    Friend Shared Function WriteConfig(ByVal dir As String, ByVal ParamArray pairs() As String) As String
        ' The config is always written as App.exe.config in the given folder. Writing again into
        ' the same folder replaces the file.
        Dim file As String = Path.Combine(dir, "App.exe.config")
        Dim text As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<configuration>" & vbCrLf & "  <appSettings>" & vbCrLf & "    <!-- keep this comment -->" & vbCrLf
        ' The pairs alternate key and value, so the count must be even, or pairs(i + 1) runs past
        ' the end. Values are inserted as they are, without XML escaping.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            text &= "    <add key=""" & pairs(i) & """ value=""" & pairs(i + 1) & """ />" & vbCrLf
        Next
        System.IO.File.WriteAllText(file, text & "  </appSettings>" & vbCrLf & "</configuration>" & vbCrLf)
        Return file
    End Function

    ''' <summary>Config of ShowError with every sink on for the given masks; no LogFileSize, so the text log keeps 500000 bytes.</summary>
    Private Shared Function SinksConfig(ByVal dir As String, ByVal rssLevel As String, ByVal cyclicLevel As String, ByVal logLevel As String, ByVal eventLevel As String, Optional ByVal switch As String = "True") As String
        ' The one switch value turns all four sinks on or off together. Each sink gets its own
        ' level mask and its own file in dir.
        Return WriteConfig(dir, "RSS", switch, "RSSMessageTypeLevel", rssLevel, "RssFileNamer", Path.Combine(dir, "feed.xml"),
            "RSSfeedTitle", "App feed", "RSSfeedLink", "http://localhost/", "RSSfeedDescription", "errors", "RSSitemTitle", "App",
            "RSSitemLink", "http://localhost/item", "RSSAuthor", "admin", "RSSFileSize", "100000",
            "CyclicLog", switch, "CyclicMessageTypeLevel", cyclicLevel, "CyclicLogFileName", Path.Combine(dir, "cyclic.log"), "CyclicLogFileSize", "2000",
            "Log", switch, "LogMessageTypeLevel", logLevel, "LogFileName", Path.Combine(dir, "app.log"),
            "Event", switch, "EventMessageTypeLevel", eventLevel, "EventSource", "SecTestSource")
    End Function

    <Fact>
    Public Sub ShowErrorShowsTheFormAndWritesEverySinkSwitchedOn()
        Dim dir As String = NewDir()
        ' Mono reads this variable and keeps event logs as files under the given folder. The
        ' variable is cleared in Finally.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(dir, "events"))
        Try
            ' A mask of 15 is 1 + 2 + 4 + 8, so every message type passes every sink.
            Wrapper.appConfigFile = SinksConfig(dir, "15", "15", "15", "15")
            ' ShowError answers a form that cannot be made with a modal MsgBox: fail here instead.
            Call New ErrorForm().Dispose()
            ' Only this first call passes True, and only its form is looked up afterwards.
            Wrapper.ShowError("disk is full", Constants.MessageType.Warning, True, False, False)
            ' Single requires exactly one open ErrorForm with this message. The form is closed so
            ' later tests do not find it.
            Dim form As Form = Application.OpenForms.OfType(Of ErrorForm)().Single(Function(f) f.ClipboardMsg = "disk is full")
            Assert.Equal("disk is full", form.Controls.Find("txtFirstError", True)(0).Text)
            form.Close()
            Wrapper.ShowError("second", Constants.MessageType.Errors, False, False, False)

            Dim feed As String = File.ReadAllText(Path.Combine(dir, "feed.xml"))
            ' Splitting on "<item>" gives one more piece than there are items, so 2 means both
            ' calls reached the feed.
            Assert.Equal(2, feed.Split({"<item>"}, StringSplitOptions.None).Length - 1)
            Assert.Contains("<title>App Warning</title>", feed)
            Assert.Contains("disk is full", feed)
            Dim cyclic As String = File.ReadAllText(Path.Combine(dir, "cyclic.log"))
            ' The message type is written after a space and before the message text.
            Assert.Contains(" Warning disk is full", cyclic)
            Assert.Contains(" Errors second", cyclic)
            Assert.Contains(" Warning disk is full", File.ReadAllText(Path.Combine(dir, "app.log")))
            ' The key names the source; the log is the product's.
            Using log As EventLog = EventLog.GetEventLogs().Single()
                Assert.Equal(2, log.Entries.Count)
                Assert.Equal("SecTestSource", log.Entries(0).Source)
                Assert.Equal(EventLogEntryType.Warning, log.Entries(0).EntryType)
            End Using
            ' After two events, ShowError has written the counter EventNumbers = "2" back into the
            ' config file.
            Assert.Equal("2", New XML.AppSettings(Wrapper.appConfigFile, "appSettings").GetValue("EventNumbers"))
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub SinksWriteOnlyForTheirLevelMaskAndSwitch()
        Dim dir As String = NewDir()
        Try
            ' Masks: RSS 8, the others 1. Warning (4) reaches none of them, Errors (8) the RSS sink only.
            Wrapper.appConfigFile = SinksConfig(dir, "8", "1", "1", "1")
            Wrapper.ShowError("warned", Constants.MessageType.Warning, False, False, False)
            Assert.False(File.Exists(Path.Combine(dir, "feed.xml")))
            Wrapper.ShowError("failed", Constants.MessageType.Errors, False, False, False)
            Assert.Contains("failed", File.ReadAllText(Path.Combine(dir, "feed.xml")))
            Assert.False(File.Exists(Path.Combine(dir, "cyclic.log")))
            Assert.False(File.Exists(Path.Combine(dir, "app.log")))

            ' All switches off: nothing is written; an empty message shows no form either.
            File.Delete(Path.Combine(dir, "feed.xml"))
            Wrapper.appConfigFile = SinksConfig(dir, "15", "15", "15", "15", "False")
            Wrapper.ShowError("off", Constants.MessageType.Errors, False, False, False)
            Wrapper.ShowError("", Constants.MessageType.Errors, True, False, False)
            Assert.DoesNotContain(Application.OpenForms.OfType(Of ErrorForm)(), Function(f) f.ClipboardMsg = "")
            ' Only the config remains, which proves that no sink created a file while the switches
            ' were "False".
            Assert.Equal({"App.exe.config"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).ToArray())

            ' With no CyclicLogFileName the cyclic log lies under APPDATA.
            Environment.SetEnvironmentVariable("APPDATA", dir)
            Wrapper.appConfigFile = WriteConfig(dir, "CyclicLog", "True", "CyclicMessageTypeLevel", "15", "CyclicLogFileSize", "2000")
            Wrapper.ShowError("unnamed", Constants.MessageType.Errors, False, False, False)
            Assert.Contains(" Errors unnamed", File.ReadAllText(Directory.GetFiles(dir, "*_.log", SearchOption.AllDirectories).Single()))
        Finally
            Environment.SetEnvironmentVariable("APPDATA", Nothing)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub LogToFileAppendsDatedLinesWithTheSeverityAndErrorDetails()
        Dim dir As String = NewDir()
        Try
            ' The Logs subfolder does not exist yet, so the write must create it.
            Dim fi As New FixIt With {.FileName = Path.Combine(dir, "Logs", "app.log")}
            fi.LogToFile("started", Constants.MessageType.Information)
            Try
                Throw New InvalidOperationException("bad state")
            Catch ex As Exception
                ' The Exception overload writes a tagged block. Its lines are joined with vbLf
                ' before searching, because the block can span several lines.
                fi.LogToFile(ex, Constants.MessageType.Errors)
            End Try
            Dim lines() As String = File.ReadAllLines(fi.FileName)
            Assert.EndsWith(" Information started", lines(0))
            Assert.Contains(" Errors <", lines(1))
            Dim text As String = String.Join(vbLf, lines)
            Assert.Contains("bad state", text)
            Assert.Contains("Base = System.InvalidOperationException", text)
            Assert.Contains("<StackTrace/>Stack = ", text)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>One byte a character, as the cyclic log writes them.</summary>
    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    <Fact>
    Public Sub CyclicLogWrapsAtItsSizeAndReturnsTheNextPosition()
        Dim dir As String = NewDir()
        Try
            Dim file As String = Path.Combine(dir, "c", "cyclic.log")
            ' Each entry goes after the last one, until the next would pass 400 bytes: then it
            ' starts the file again and the position returned falls back.
            Dim positions As New List(Of Integer) From {0}
            Do
                positions.Add(FixIt.WriteToCyclicLog(file, "entry " & positions.Count, Constants.MessageType.Warning, positions.Last(), 400))
            Loop Until positions.Last() < positions(positions.Count - 2) OrElse positions.Count > 20
            Dim n As Integer = positions.Count - 1
            Assert.InRange(n, 4, 20)
            Dim content As String = System.IO.File.ReadAllText(file, Latin1)
            ' The newest entry now lies at the start of the file: the first positions(n) + 1
            ' characters end with its text. The previous entry is still further on.
            Assert.EndsWith(" Warning entry " & n, content.Substring(0, positions(n) + 1))
            Assert.Contains(" Warning entry " & (n - 1), content)
            ' The marker line below the newest entry is the only one left.
            Assert.Equal(2, content.Split({"****"}, StringSplitOptions.None).Length - 1)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub EventLogEntriesAreWrittenClearedAndDeleted()
        Dim dir As String = NewDir()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(dir, "events"))
        Try
            Dim fi As New FixIt
            ' The entry lands in the local file store selected by MONO_EVENTLOG_TYPE.
            fi.WriteLogEntry("SecTestLog", "SecTestSrc", "hello", EventLogEntryType.Information, 7, 0)
            Using log As New EventLog("SecTestLog")
                Assert.Equal("hello", log.Entries(0).Message)
                Assert.Equal("SecTestSrc", log.Entries(0).Source)
                fi.ClearLogEntries("SecTestLog")
                ' Clearing empties the log but keeps it. Only DeleteLog removes it, so that Exists
                ' then returns False.
                Assert.Equal(0, log.Entries.Count)
            End Using
            fi.DeleteLog("SecTestLog")
            Assert.False(EventLog.Exists("SecTestLog"))
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub FlowMessagesCarryTimeAndMillisecondsInTheChosenSeparator()
        Dim dir As String = NewDir()
        Try
            Dim flow As String = Path.Combine(dir, "flow.log")
            File.WriteAllText(flow, "old run")
            ' A sleepTime of 0 is written into the config this FixIt is created with.
            Dim fi As New FixIt(flow, WriteConfig(dir, "sleepTime", "0"))
            ' The earlier "old run" content is moved to flow.log.bak. The path returned is the
            ' fresh flow file.
            Assert.Equal(flow, fi.CreateNewFlowFile(flow))
            Assert.Equal("old run", File.ReadAllText(flow & ".bak"))
            fi.WriteFlowMessage("Pay(check)</fp/>Start</fp/>note")
            ' This message has no separator in it and is dropped, so only two lines reach the
            ' file.
            fi.WriteFlowMessage("dropped without a separator")
            ' From here on, messages are split on "|" instead of "</fp/>".
            fi.FlowPocessSeparator = "|"
            fi.WriteFlowMessage("Pay(check)|Stop")
            Dim lines() As String = File.ReadAllLines(flow)
            Assert.Equal(2, lines.Length)
            ' The fields are the process, its state, the time as text, that time in seconds since
            ' midnight, milliseconds from 0 to 999, and the note.
            Dim f() As String = lines(0).Split({"</fp/>"}, StringSplitOptions.None)
            Assert.Equal({"Pay(check)", "Start"}, f.Take(2).ToArray())
            Assert.Equal(FixIt.TimeToHHMMSS(f(2)), CInt(f(3)))
            Assert.InRange(CInt(f(4)), 0, 999)
            Assert.Equal("note", f(5))
            Assert.StartsWith("Pay(check)|Stop|", lines(1))
            ' 12 * 3600 + 34 * 60 + 56 = 43200 + 2040 + 56 = 45296.
            Assert.Equal(45296, FixIt.TimeToHHMMSS("12:34:56"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub WriteCaptureLeavesAJpegOfTheActiveWindow()
        Dim dir As String = NewDir()
        Try
            ' The shots folder does not exist beforehand, so WriteCapture must create it.
            Dim jpeg As String = Path.Combine(dir, "shots", "screen.jpg")
            FixIt.WriteCapture(jpeg)
            Using img As Drawing.Image = Drawing.Image.FromFile(jpeg)
                Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
                ' The capture has the primary screen's full size.
                Assert.Equal(Screen.PrimaryScreen.Bounds.Size, img.Size)
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub BusinessProcessTableIsWrittenToItsFile()
        Dim dir As String = NewDir()
        Try
            Dim flow As String = Path.Combine(dir, "flow.log")
            ' The config supplies two RGB triples under shapeColors.
            Dim fi As New FixIt(flow, WriteConfig(dir, "shapeColors", "(1,2,3)|(4,5,6)"))
            fi.CreateNewFlowFile(flow)
            ' The inner process runs twice: its second run is folded into the first.
            For Each line As String In {"Order(*take order)</fp/>Start", "Check(*check stock)</fp/>Start", "Check(*check stock)</fp/>Stop",
                                        "Check(*check stock)</fp/>Start", "Check(*check stock)</fp/>Stop", "Order(*take order)</fp/>Stop"}
                fi.WriteFlowMessage(line)
            Next
            Dim table As String = Path.Combine(dir, "process.xls")
            fi.CreateArrayBusinessProcess(table)
            ' Blank lines are dropped before the rows are counted.
            Dim rows() As String = File.ReadAllLines(table).Where(Function(r) r <> "").ToArray()
            ' The caption, the outer process (its Stop row glued in) and the inner one.
            Assert.Equal(3, rows.Length)
            Assert.Equal(Constants.FlowTableHeader, rows(0))
            ' "</xls/>" separates the fields. Rows are numbered from 1, in the order the processes
            ' first started.
            Assert.StartsWith("1</xls/>Order(*take order) - Start = ", rows(1))
            Assert.StartsWith("2</xls/>Check(*check stock) - Start = Продолжительность - ", rows(2))
            ' The Check row ends with the colour text 255,255,255 and the word Process.
            Assert.EndsWith("</xls/>Check(255,255,255)</xls/>Process", rows(2))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
