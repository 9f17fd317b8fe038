Option Explicit On 
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.IO
Imports System.Collections
Imports System.Text
Imports System.Threading
Imports System.Reflection
Imports System.Xml
Imports System.Drawing

Namespace IO

    ''' <summary>
    ''' Класс предназначен для работы с файлами перечисление свойст файла жесткий диск и файл в памяти
    ''' </summary>
    ''' <remarks></remarks>
    Public Class FilesAndDir

        ''' <summary>
        ''' ErrorString (Описание ошибк если она возникнет)
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ErrorString As String

        ''' <summary>
        ''' The listing methods compare only against FalseRecursion, so any value other than 0
        ''' recurses.
        ''' </summary>
        Public Enum IsRecursion
            TrueRecursion = 1
            FalseRecursion = 0
        End Enum

        Public Enum EnvironmentVars
            APPDATA
        End Enum

        Private Const DELIMITER_BACKSLASH As String = "\"
        Private Const DELIMITER_FORWARDSLASH As String = "/"

        'Enumeration for encoding.
        Public Enum Codes 'Растояние от первого символа в списке
            ASCII = 0
            BIGENDIANUNICODE = 1
            [DEFAULT] = 2
            UNICODE = 3
            UTF7 = 4
            UTF8 = 5
            UTF32 = 6
        End Enum

    
        ''' <summary>
        ''' Read an embedded resource and return it as an object chosen by its extension.
        ''' </summary>
        ''' <param name="resourceName">Some resource file included in the build with an xml extension</param>
        ''' <param name="ApplicationExecutable">Full path of the executable or .dll thread.DomainName (eg: realcommon.dll, or C:\command.dll)</param>
        Public Shared Function GetEmbeddedResource(ByVal ApplicationExecutable As String, ByVal resourceName As String, Optional ByVal encoding As Encoding = Nothing) As Object
            Try
                ' A missing encoding means Encoding.Default, which only the text branch uses.
                If encoding Is Nothing Then encoding = System.Text.Encoding.Default
                ' LoadFile needs ApplicationExecutable as a full path.
                Dim executionAssembly As Assembly = System.Reflection.Assembly.LoadFile(ApplicationExecutable)
                Dim manifestResourceNames() As String = executionAssembly.GetManifestResourceNames
                Dim resName As String = ""
                For Each resName In manifestResourceNames
                    ' A short name resolves to the first manifest name, in manifest order, that
                    ' contains "." & resourceName after position 0. For example "Settings.xml"
                    ' matches "App.Resources.Settings.xml". A name that matches nothing passes
                    ' through unchanged, so a full manifest name also works.
                    If resName.IndexOf("." & resourceName) > 0 Then
                        resourceName = resName
                        Exit For
                    End If
                Next
                Dim manifestResourceStream As Stream = executionAssembly.GetManifestResourceStream(resourceName)
                If Not manifestResourceStream Is Nothing Then
                    ' The extension of the resolved name picks the return type. Text types give a
                    ' String, .xml an XmlDocument, .ico an Icon, image types a Bitmap, and
                    ' anything else the open Stream.
                    Select Case System.IO.Path.GetExtension(resourceName).ToLower()
                        Case ".txt", ".htm", ".html", ".css", ".js", ".config", ".vb", ".snk", ".hhc", ".hhk"
                            Return New StreamReader(manifestResourceStream, encoding).ReadToEnd()
                        Case ".xml"
                            ' This branch does not use encoding. The StreamReader reads UTF-8
                            ' unless the data starts with a byte order mark.
                            Dim reader As StreamReader = New StreamReader(manifestResourceStream)
                            Dim xmlDoc As New XmlDocument
                            xmlDoc.LoadXml(reader.ReadToEnd())
                            Return xmlDoc
                        Case ".ico"
                            Return New Icon(manifestResourceStream)
                        Case ".bmp", ".gif", ".jpg", ".jpeg", ".exif", ".wmf", ".emf", ".png", ".tif", ".tiff"
                            ' A Bitmap keeps reading from its stream for its whole life, so the
                            ' stream is not closed here.
                            Return New Bitmap(manifestResourceStream)
                        Case Else
                            ' The caller owns this stream and must close it.
                            Return manifestResourceStream
                    End Select
                Else
                    ' An unknown resource gives Nothing, not an exception.
                    Return Nothing
                End If
            Catch ex As Exception
                ' Every failure, a bad path included, is rethrown as a plain Exception naming the
                ' resource and the assembly path.
                Throw New Exception("Error in FilesAndDir.GetEmbeddedResource" & " details: " & vbCrLf & "resourceName= " & resourceName & " from " & ApplicationExecutable & vbCrLf & Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        'current call from a process to CopyFolders(0,currentprocess.fileinfo,"C:\temp\out\")
        'must end in backslash
        Public Shared Sub CopyFolders(ByVal fileCount As Integer, ByVal fileInfo() As System.IO.FileSystemInfo, ByVal destinationPath As String)
            ' Start with fileCount 0. Each call handles one entry and then calls itself for the
            ' next, so stack depth grows with the number of entries per folder plus the nesting
            ' depth. destinationPath must end with a backslash because names are appended
            ' directly.
            Try
                ' Folders and files are told apart by their type, so a file without an extension
                ' or a folder with a dot in its name is copied as what it is.
                If TypeOf fileInfo(fileCount) Is DirectoryInfo Then 'folder
                    Dim newDirInfo As DirectoryInfo = CType(fileInfo(fileCount), DirectoryInfo)
                    Dim filesInfo() As System.IO.FileSystemInfo
                    System.IO.Directory.CreateDirectory(destinationPath & newDirInfo.Name)
                    filesInfo = newDirInfo.GetFileSystemInfos
                    ' An empty folder is still created above, just not recursed into.
                    If filesInfo.Length > 0 Then CopyFolders(0, filesInfo, destinationPath & newDirInfo.Name & "\")
                Else
                    Dim newFileInfo As FileInfo = CType(fileInfo(fileCount), FileInfo)
                    File.Copy(newFileInfo.FullName, destinationPath & newFileInfo.Name, True)
                End If
                ' fileInfo must hold at least one entry, since index fileCount is read first. The
                ' chain stops at the last index.
                If fileCount < fileInfo.GetUpperBound(0) Then CopyFolders(fileCount + 1, fileInfo, destinationPath)
            Catch ex As Exception
                Throw New Exception(Logger.FixIt.ErrorDetails(ex))
            End Try
        End Sub

        ''' 
        ''' <summary>
        ''' Рекурсивное копирование файлов и папок
        ''' </summary>
        ''' <param name="sourcePath">Папка источник для копирования </param>
        ''' <param name="destinationPath">Папка куда надо скопировать</param>
        ''' <param name="filter">не обязательный параметр, если он не задан берем все файлы или введеный</param>
        ''' <param name="isOverWrite">не обязательный параметр, если не задан - файлы перезаписываем если
        ''' false - то только новые файлы</param>
        ''' <remarks></remarks>
        Public Shared Sub CopyDirRecurse(ByVal sourcePath As String, ByVal destinationPath As String, Optional ByVal filter As String = "*", Optional ByVal isOverWrite As Boolean = True)
            ' A missing source folder makes the method do nothing and raise nothing.
            sourcePath = AppendTerminalBackSlash(sourcePath)
            If Directory.Exists(sourcePath) Then
                Try
                    Dim fsInfo As System.IO.FileSystemInfo
                    Dim newDirInfo As DirectoryInfo
                    newDirInfo = New DirectoryInfo(sourcePath)
                    destinationPath = AppendTerminalBackSlash(destinationPath)
                    For Each fsInfo In newDirInfo.GetFileSystemInfos
                        ' Files pass through AcceptFile with filter as a space-separated extension
                        ' list. The default "*" matches every file, one without an extension too.
                        ' The copy goes through CopyFile, which keeps the old target as .bak until
                        ' it succeeds.
                        If TypeOf fsInfo Is FileInfo Then
                            'файл
                            If AcceptFile(fsInfo.FullName, filter, True) AndAlso (isOverWrite OrElse Not File.Exists(destinationPath & fsInfo.Name)) Then
                                ' Make the file
                                CopyFile(fsInfo.FullName, destinationPath & fsInfo.Name, True)
                            End If
                        Else ''ПАПКА 
                            ' Folders are created even when none of their files pass the filter.
                            Directory.CreateDirectory(destinationPath & fsInfo.Name) 'successfully creates the directory with correct permissions
                            CopyDirRecurse(fsInfo.FullName, destinationPath & fsInfo.Name, filter, isOverWrite)
                        End If
                    Next
                Catch ex As Exception
                    Throw New Exception("Ошибка в FilesAndDir.CopyDirRecurse (Рекурсивное копирование файлов и папок)" & vbCrLf & _
                             "данные в момент ошибки" & vbCrLf & _
                             "sourcePath(Путь источника) = " & sourcePath.ToString & vbCrLf & _
                             "destinationPath(Путь получателя) = " & destinationPath.ToString & vbCrLf & vbCrLf & _
                             Logger.FixIt.ErrorDetails(ex))
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the folder is gone or never existed. Failure text goes to the Shared
        ''' ErrorString, which each failing call overwrites.
        ''' </summary>
        Public Shared Function DeleteDir(ByVal dirName As String, ByVal recursiveDeletion As Boolean) As Boolean
            If Not Directory.Exists(dirName) Then
                Return True
            Else
                Try
                    ' With recursiveDeletion False, a folder that is not empty raises and the
                    ' result is False.
                    Directory.Delete(dirName, recursiveDeletion)
                    Return True
                Catch ex As Exception
                    ErrorString = "Errors in FilesAndDir.DeleteDir (Deletes a directory with options to delete subdirectories and files recursively)" & vbCrLf & _
                                "data : " & vbCrLf & _
                                "dirName(SourceDirectory to Create. Must be a fully qualified path. ) = " & dirName.ToString() & vbCrLf & _
                                "recursiveDeletion(True to remove all files and subdirectories, otherwise False.) = " & recursiveDeletion.ToString() & vbCrLf & vbCrLf & _
                                 Logger.FixIt.ErrorDetails(ex)
                    Return False
                End Try
            End If
        End Function

        ''' 
        ''' <summary>
        ''' Содаем папку.
        ''' </summary>
        ''' <param name="dirName">Полный путь папки</param>
        ''' <param name="errorString">Описание ошибки если она возникнет</param>
        ''' <returns>false - не создана true - создана</returns>
        ''' <remarks></remarks>
        Public Shared Function CreateDir(ByVal dirName As String, Optional ByVal errorString As String = "") As Boolean
            ' errorString only appears in the exception message; the result is only True or False.
            Try
                If dirName Is Nothing Then
                    CreateDir = False
                ElseIf dirName.Length <= 3 Then
                    CreateDir = False
                ElseIf Directory.Exists(dirName) Then
                    CreateDir = True
                ElseIf File.Exists(dirName) Then
                    CreateDir = False
                Else
                    Directory.CreateDirectory(dirName)
                    CreateDir = True
                End If
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.CreateDir (Содаем папку.)" & vbCrLf & _
                             "данные в момент ошибки" & vbCrLf & _
                             "dirName(Полный путь папки) = " & dirName.ToString() & vbCrLf & _
                             "errorString(Описание ошибки если она возникнет) = " & errorString.ToString() & vbCrLf & vbCrLf & _
                              Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        '------------------------------------------------------------------------------------
        '                              ПРОВЕРКА СТАТУСА ФАЙЛА
        '------------------------------------------------------------------------------------
        'проверка на захват файла другим потоком
        '------------------------------------------------------------------------------------
        Public Shared Function GetStatusFile(ByVal fileName As String, Optional ByVal accessType As Boolean = False, Optional ByRef response As String = "") As Boolean
            ' A Nothing or missing file name returns False with response unchanged, so False alone
            ' does not mean the file is held.
            If fileName Is Nothing Then
                'файл отсутствует
                Return False
            ElseIf Not File.Exists(fileName) Then
                'файл отсутствует
                Return False
            End If
            Dim fs As FileStream = Nothing
            Try
                ' accessType False tests reading and True tests writing. These constructors share
                ' as FileShare.Read, so the open fails when another handle is incompatible with
                ' that access. The handle is closed again in Finally, so the answer can be stale
                ' by the time the caller acts.
                Select Case accessType
                    Case False
                        fs = New FileStream(fileName, FileMode.Open, FileAccess.Read)
                        If fs.CanRead Then
                            Return True
                        End If
                    Case True
                        ' Append mode positions at the end and writes nothing, so the test leaves
                        ' the content as it was.
                        fs = New FileStream(fileName, FileMode.Append, FileAccess.Write)
                        If fs.CanWrite Then
                            Return True
                        End If
                End Select
            Catch ex As Exception
                ' The exception text goes back through response.
                response = ex.Message
                Return False
            Finally
                If Not (fs Is Nothing) Then
                    fs.Flush()
                    fs.Close()
                End If
            End Try
        End Function

        ''' 
        ''' <summary>
        ''' Удаляем файл fileName
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FileDelete(ByVal fileName As String, Optional ByRef errorString As String = "") As Boolean
            Try
                If System.IO.File.Exists(fileName) Then
                    ' Clearing attributes first lets read-only files be deleted, which File.Delete
                    ' refuses otherwise.
                    System.IO.File.SetAttributes(fileName, FileAttributes.Normal)
                    System.IO.File.Delete(fileName)
                End If
                ' A missing file counts as success.
                errorString = ""
                Return True
            Catch ex As Exception
                errorString = Logger.FixIt.ErrorDetails(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Delete temp files by mask
        ''' удаляем все файлы в директории в имени которых встречается подстрока killMask
        ''' </summary>
        ''' <param name="killMask">Маска для поиска в имени файла</param>
        ''' <param name="folderPath">Путь, где искать файлы</param>
        ''' <remarks></remarks>
        Public Shared Sub KillTmpFiles(ByVal killMask As String, ByVal folderPath As String, _
                                       Optional ByVal isRecursive As Boolean = False)
            Try
                ' With isRecursive the files of the subfolders are examined too.
                Dim listOfFiles() As String = System.IO.Directory.GetFiles(folderPath, "*", If(isRecursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                For i As Integer = 0 To listOfFiles.GetUpperBound(0)
                    ' The test runs on the file name without its extension, and an empty killMask
                    ' selects every file.
                    If System.IO.Path.GetFileNameWithoutExtension(listOfFiles(i)).IndexOf(killMask) <> -1 Then
                        ' Failures on single files are not reported; FileDelete's result is
                        ' dropped.
                        FileDelete(listOfFiles(i))
                    End If
                Next i
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.KillTmpFiles (Удаляем все файлы в директории в имени которых встречается подстрока killMask)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "killMask(Маска для поиска в имени файла) = " & killMask.ToString() & vbCrLf & _
                                    "folderPath(Путь, где искать файлы) = " & folderPath.ToString() & vbCrLf & vbCrLf & _
                                    Logger.FixIt.ErrorDetails(ex))

            End Try
        End Sub

        ''' <summary>
        ''' FileToArray - читаем файл и возвращаем его как одномерный массив
        '''   Read the file and return it as a one dimensional array.
        '''   .
        ''' </summary>
        ''' <param name="fileName">
        ''' Полный путь файла
        ''' </param>
        ''' <param name="separator">
        ''' По каким символам строку с файлом разбивать, например ;
        ''' </param>
        ''' <param name="coding">
        ''' Перечисляемый тип из колекции
        ''' </param>
        ''' <returns>Массив строковых переменных</returns>
        ''' <remarks></remarks>
        Public Shared Function FileToArray( _
                                ByVal fileName As String, _
                                Optional ByVal separator As String = vbCrLf, _
                                Optional ByVal coding As Codes = Codes.DEFAULT) As String()
            ' A missing file gives Nothing, not an empty array, so callers must test for Nothing.
            If Not File.Exists(fileName) Then
                Return Nothing
            End If
            ' Codes.DEFAULT, and any value not listed below, keeps Encoding.Default.
            Dim myEncoding As System.Text.Encoding = System.Text.Encoding.Default
            Select Case coding
                Case Codes.UTF8
                    myEncoding = System.Text.Encoding.UTF8
                Case Codes.UTF7
                    myEncoding = System.Text.Encoding.UTF7
                Case Codes.ASCII
                    myEncoding = System.Text.Encoding.ASCII
                Case Codes.BIGENDIANUNICODE
                    myEncoding = System.Text.Encoding.BigEndianUnicode
                Case Codes.UNICODE
                    myEncoding = System.Text.Encoding.Unicode
                Case Codes.UTF32
                    myEncoding = System.Text.Encoding.UTF32
            End Select
            Try
                Dim temp As String
                temp = FileToString(fileName, myEncoding)
                ' The default separator is normalized: every CR becomes LF, then LF pairs collapse
                ' in one pass. Worked: "a\r\nb" becomes "a\n\nb", then "a\nb", giving {"a","b"}.
                ' "a\r\n\r\nb" becomes "a\n\n\n\nb", then "a\n\nb", so a blank line survives as
                ' one empty element.
                If separator = vbCrLf Then
                    temp = temp.Replace(ControlChars.Cr, ControlChars.Lf)
                    temp = temp.Replace(ControlChars.Lf & ControlChars.Lf, ControlChars.Lf)
                    separator = ControlChars.Lf
                End If
                ' Split uses only the first character of separator. A trailing line break adds a
                ' final empty element.
                Return temp.Split(CChar(separator))
            Catch ex As Exception
                Throw New Exception(Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function


        ''' <summary>
        ''' ArrayToFile - пишем массив в файл добавляя разделитель между строками
        '''   Write array with a separator to  the end of line
        ''' </summary>
        ''' <param name="fileName">
        ''' </param>
        ''' <param name="arrList">
        ''' </param>
        ''' <param name="separator">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks></remarks>
        Public Shared Function ArrayToFile( _
                            ByVal fileName As String, _
                            ByVal arrList() As String, _
                            Optional ByVal separator As String = vbCrLf) As String
            Dim i As Int16
            Dim result As String = ""

            Try
                ' The separator follows every element, the last one included. Arrays of more than
                ' 32,767 elements overflow the Int16 counter and raise.
                For i = 0 To arrList.GetUpperBound(0)
                    result &= arrList(i) & separator
                Next
                ' The returned string keeps the trailing separator, while WriteFile trims trailing
                ' LF and CR and adds one CRLF. With ";" and {"a","b"} the return is "a;b;" and the
                ' file holds "a;b;" plus CRLF. An empty array gives "", and WriteFile writes
                ' nothing.
                WriteFile(fileName, result)
                ArrayToFile = result
            Catch ex As Exception
                Throw New Exception(Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function


        ''' <summary>
        ''' Open the file based upon a file mode access and share
        '''   Открываем файл основываясь на режимах доступа
        ''' </summary>
        ''' <param name="fileName">Полный путь файла</param>
        ''' <param name="mode">read write ....</param>
        ''' <param name="access">читать писать ...</param>
        ''' <param name="share">не распространяется монопольно...</param>
        ''' <returns>Открытый файлыый поток</returns>
        ''' <remarks></remarks>
        Public Shared Function OpenFileWithParameters( _
            ByVal fileName As String, _
            ByVal mode As FileMode, _
            ByVal access As FileAccess, _
            ByVal share As FileShare) As FileStream

            Try
                ' Any failure returns Nothing and discards the reason. The caller owns a returned
                ' stream and must close it.
                Return File.Open(fileName, mode, access, share)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads the entire file and assigns it to the string buffer.  If there is an encoding error, then it will unicode will be forced on
        ''' the file and it will be read as a unicode file.
        '''   Загружаем окончательный файл и собираем его в строку с наименованием Encoding - проверяем
        '''   на принадлежность юникоду. При ошибке огружаем файл юникодом и собираем его от юникода.
        ''' </summary>
        ''' <param name="encoding">Полный путь файла как его загрузили</param>
        ''' <param name="fileName">Полный путь файла</param>
        ''' <param name="Encoding">Содержит строку того как был считыван файл
        ''' MUST HAVE THIS PARAMETERIZED, otherwise the malfunctioning batch monster WILL get you</param>
        ''' <remarks></remarks>
        Public Shared Function FileToString( _
            ByVal fileName As String, _
            Optional ByRef errorString As String = "", _
            Optional ByRef encoding As String = "") As String

            ' A missing file returns "" without touching errorString or encoding.
            If Not File.Exists(fileName) Then
                Return ""
            End If

            Try
                Dim orgFileLen As Integer
                Dim orgStrLen As Integer

                'The original file
                orgFileLen = (File.ReadAllBytes(fileName).Length - 1)
                ' The byte count and the UTF-8 character count decide the path; both carry the
                ' same -1, so only their difference matters. A file whose bytes each decode to one
                ' character, as pure ASCII text without a preamble does, gives equal counts (10
                ' bytes, 10 characters) and is read with Encoding.Default.
                orgStrLen = (File.ReadAllText(fileName, System.Text.Encoding.UTF8).Length - 1)
                'DO NOT assume that this is a UTF8 representation of the file
                '    just because ou are REading it as a UTF8 file and you did not get an error

                If (orgFileLen = orgStrLen) Then 'Bytes vs unicode File
                    'Must be a default file.  UTF8 will correctly read UTF8 encoding so they must be the same
                    encoding = "Default"
                    ' encoding reports which decoder produced the text: "Default" or "UTF8".
                    Return File.ReadAllText(fileName, System.Text.Encoding.Default)
                Else
                    'Represented standard file
                    ' The copy goes to the temp folder, so the file's own folder need not be writable.
                    Dim copyName As String = Path.GetTempFileName()
                    Call WriteFile(copyName, File.ReadAllText(fileName, System.Text.Encoding.UTF8), System.Text.Encoding.UTF8, False)   'Удален перезапись всхего обьема
                    Dim repStrLen As Integer = (File.ReadAllText(copyName, System.Text.Encoding.UTF8).Length - 1)
                    Dim repFileLen As Integer = (File.ReadAllBytes(copyName).Length - 1)
                    Call FileDelete(copyName)
                    ' UTF-8 is accepted when the copy has as many characters as the original and
                    ' its byte length is equal, or exactly 3 longer for the added preamble.
                    ' Worked: a UTF-8 file without preamble holding 4 ASCII letters and 2 two-byte
                    ' letters is 8 bytes and 6 characters, so orgFileLen = 7 and orgStrLen = 5.
                    ' The copy is 11 bytes and 6 characters, so repFileLen = 10 = orgFileLen + 3
                    ' and UTF-8 is chosen. Undecodable bytes turn into replacement characters that
                    ' take 3 bytes each when written back, so such text usually fails this test
                    ' and falls through to Default.
                    If (repStrLen = orgStrLen) OrElse (repStrLen = orgStrLen + 3) Then 'here we are allowing for the possibility that the
                        If (orgFileLen = repFileLen) OrElse (repFileLen = orgFileLen + 3) Then
                            'file was re-written via the memory stream which drops the 3 byte prefex which identifies itself
                            'as a UTF8 file
                            encoding = "UTF8"
                            Return File.ReadAllText(fileName, System.Text.Encoding.UTF8)
                        End If
                    End If
                    encoding = "Default"
                    Return File.ReadAllText(fileName, System.Text.Encoding.Default)
                End If
            Catch ex As Exception
                ' Any failure returns "" with the details in errorString, so an empty result alone
                ' does not tell an empty file from a failed read.
                errorString = Logger.FixIt.ErrorDetails(ex)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Reads the entire file and assigns it to the string buffer.  If there is an encoding error, then it will unicode will be forced on
        ''' the file and it will be readed as a unicode file.
        '''   Загружаем окончательный файл и собираем его в строку при ошибке огружаем файл UTF8
        ''' </summary>
        ''' <param name="fileName">Полный путь файла</param>
        ''' <param name="encoding">Разрешение файла</param>
        ''' <remarks> Содержит строку того как был считыван файл
        ''' MUST HAVE THIS PARAMETERIZED, otherwise the malfunctioning batch monster WILL get you</remarks>
        Public Shared Function FileToString( _
            ByVal fileName As String, _
            ByVal encoding As System.Text.Encoding) As String

            ' Nothing or a missing file gives "", while FileToStringBuilder returns Nothing for
            ' the same input.
            If fileName Is Nothing Then
                Return ""
            ElseIf Not (File.Exists(fileName)) Then
                Return ""
            End If


            Dim fs As StreamReader = Nothing
            Try
                ' StreamReader still honours a byte order mark in the file over the given
                ' encoding.
                fs = New StreamReader(fileName, encoding)
                Return fs.ReadToEnd
            Catch ex As Exception
                FileToString = Nothing
                ' The original exception type is lost; only its text survives in the new message.
                Throw New Exception(ex.ToString)
            Finally
                If Not (fs Is Nothing) Then
                    fs.Close()
                    fs = Nothing
                End If
            End Try
        End Function

        Public Shared Function CompareFiles( _
                        ByVal fileName1 As String,
                        ByVal fileName2 As String,
                        Optional ByRef encoding As String = "") As Boolean

            If _
                        (Not File.Exists(fileName1)) OrElse _
                        (Not File.Exists(fileName2)) Then
                Return False
            End If
            Try
                ' Both files go through the encoding-detecting FileToString, so decoded text is
                ' compared. A UTF-8 file with a preamble and the same text without one compare
                ' equal. encoding ends up holding the result for fileName2. A read failure gives
                ' "" for that side.
                If (FileToString(fileName1, , encoding) = FileToString(fileName2, , encoding)) Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw New Exception(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Reads the entire file and assigns it to the string buffer.  If there is an encoding error, then it will unicode will be forced on
        ''' the file and it will be readed as a unicode file.
        ''' Загружаем окончательный файл и собираем его в строку при ошибке огружаем файл UTF8
        ''' </summary>
        ''' <param name="encoding">Содержит строку того как был считыван файл
        ''' MUST HAVE THIS PARAMETERIZED, otherwise the malfunctioning batch monster WILL get you</param>
        ''' <param name="fileName">Полный путь файла как его загрузили</param>
        ''' <remarks></remarks>
        Public Shared Function FileToStringBuilder( _
                                ByVal fileName As String, _
                                ByVal encoding As System.Text.Encoding) As System.Text.StringBuilder
            If fileName Is Nothing Then
                Return Nothing
            ElseIf Not File.Exists(fileName) Then
                Return Nothing
            End If


            Try
                FileToStringBuilder = New StringBuilder(FileToString(fileName, encoding))
            Catch ex As Exception
                Throw New Exception(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Read the Stream утф и собираем его в строку при ошибке огружаем файл UTF8
        ''' Format of the stream (file streamed in) is UTF8 unicode.  For the test
        ''' в формат UNICODE.
        ''' </summary>
        ''' <param name="fileStream"></param>
        ''' <remarks>
        ''' It then reads byte by byte to confirm that its unicode, the first byte must be 
        ''' either D0, D9 or D1, any of the three should be discarded if it starts this way
        ''' </remarks>
        Public Shared Function StreamUtfToString(ByVal fileStream As StreamReader) As String

            Dim bufFile As String
            Dim encoding As New System.Text.UTF8Encoding

            Try
                bufFile = fileStream.ReadToEnd
                ' The text is encoded back to UTF-8 only to scan its bytes.
                Dim byteFile() As Byte = encoding.GetBytes(bufFile)
                Dim i As Integer

                For i = 0 To byteFile.GetUpperBound(0)
                    ' 208 and 209 (0xD0, 0xD1) are the UTF-8 lead bytes for U+0400 to U+047F, the
                    ' basic Cyrillic block. The reader is closed only when such a byte is found;
                    ' the same text is returned either way.
                    If (byteFile(i) = 208) Or (byteFile(i) = 209) Then
                        fileStream.Close()
                        Return bufFile
                    End If
                Next i
                Return bufFile
            Catch ex As Exception
                Throw New Exception("Ошибка в StreamUtfToString (Считываю файл целиком и помещаю его в буфер " & _
                                    " - для тестовых файлов)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "fileStream(Полное имя файла) = " & fileStream.ToString & _
                                    vbCrLf + vbCrLf + vbCrLf + Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        ''' <summary>
        ''' Read the Stream win и собираем его в строку при ошибке огружаем файл
        ''' </summary>
        ''' <param name="fileStream">Полное имя файла</param>
        ''' <remarks></remarks>
        Public Shared Function StreamWinToString(ByVal fileStream As StreamReader) As String

            Try
                ' The reader's own encoding applies, and the reader stays open for the caller.
                Return fileStream.ReadToEnd
            Catch ex As Exception
                Throw New Exception("Ошибка в StreamWinToString (Считываю файл целиком и помещаю его в буфер " & _
                                    " - для тестовых файлов)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "fileStream(Полное имя файла) = " & fileStream.ToString & _
                                    vbCrLf + vbCrLf + vbCrLf + Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        ''' <summary>
        ''' Заменть в файле одну строку на другую
        ''' </summary>
        ''' <param name="fileName">Полный путь файла</param>
        ''' <param name="search">Что ищем</param>
        ''' <param name="replace">На что меняем</param>
        ''' <remarks></remarks>
        Public Shared Sub ReplaceInFile( _
                        ByVal fileName As String, _
                        ByVal search As String, _
                        ByVal replace As String, _
                        Optional ByVal isUtf8 As Boolean = False)

            ' A Nothing, empty or missing file name returns silently.
            If fileName Is Nothing Then Exit Sub
            If fileName = "" Then Exit Sub
            If Not File.Exists(fileName) Then Exit Sub

            Dim streamHelper As New Streams
            Try
                ' isUtf8 selects the same encoding for reading and writing, and the whole content
                ' is held in memory.
                If (Not isUtf8) Then

                    streamHelper.StringBuilderToFile( _
                                streamHelper.FileToStrBuilder(fileName, Coding.Encode.DEFAULT, Coding.CodePage.DEFAULT).Replace( _
                                search, replace), fileName, Coding.Encode.DEFAULT, Coding.CodePage.DEFAULT)
                Else
                    streamHelper.StringBuilderToFile( _
                                streamHelper.FileToStrBuilder(fileName, Coding.Encode.UTF8, Coding.CodePage.DEFAULT).Replace( _
                                search, replace), fileName, Coding.Encode.UTF8, Coding.CodePage.DEFAULT)
                End If
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.ReplaceInFile (Заменть в файле одну строку на другую)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "fileName( Полный путь файла ) = " & fileName.ToString & vbCrLf & _
                                    "search( Что ищем ) = " & search.ToString & vbCrLf & _
                                    "replace( На что меняем ) = " & replace.ToString & vbCrLf & vbCrLf & _
                                    Logger.FixIt.ErrorDetails(ex))
            Finally
                streamHelper = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Поиск в файле строки
        ''' </summary>
        ''' <param name="fileName">Полное имя файла </param>
        ''' <param name="search">Что ищем в файле</param>
        ''' <remarks></remarks>
        Public Shared Function SearchInFile(ByVal fileName As String, ByVal search As String) As Boolean
            Dim finder As New RegexExp.FindReplace

            Try
                ' The text comes from the encoding-detecting FileToString; a missing file gives ""
                ' to search.
                finder.TextToParse = FileToString(fileName)
                If finder.GetOneMatchByNumber(search, RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMSWC) <> "" Then
                    Return True
                End If
                ' No match leaves the function at its default result, False.
                Exit Function
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.SearchInFile (Поиск в файле строки)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "fileName( Полное имя файла ) = " & fileName.ToString & vbCrLf & _
                                     "search( Что ищем в файле ) = " & search.ToString & vbCrLf + vbCrLf + vbCrLf + _
                                     Logger.FixIt.ErrorDetails(ex))
            Finally
                finder = Nothing
            End Try
        End Function


        Public Shared Function WriteFile( _
            ByVal fileName As String, _
            ByVal contents As String, _
            Optional ByRef errorBuffer As String = "") As Boolean

            ' Nothing or empty contents return False and leave any existing file as it was.
            If fileName Is Nothing Then
                Return False
            ElseIf contents Is Nothing Then
                Return False
            ElseIf contents = "" Then
                Return False
            End If


            Dim fileNo As Integer
            ' FreeFile hands out an unused VB file number.
            fileNo = FreeFile()

            If File.Exists(fileName) Then
                ' Read-only is cleared so the file can be opened for output and truncated.
                File.SetAttributes(fileName, FileAttributes.Normal)
            End If
            ' The parent folder is created when missing. The result is not needed, since CreateDir
            ' returns False for short roots like "C:\" that exist anyway.
            CreateDir(Path.GetDirectoryName(fileName))

            Try
                FileOpen(fileNo, fileName, OpenMode.Output)
                ' Trailing LF characters are trimmed, then trailing CR characters, and PrintLine
                ' adds one CRLF. Worked: "a\r\n" is written as "a" plus CRLF. "a\r\n\r\n" loses
                ' only its last pair and is written as "a\r\n" plus CRLF. OpenMode.Output replaces
                ' the existing content.
                PrintLine(fileNo, contents.TrimEnd(CChar(vbLf)).TrimEnd(CChar(vbCr)))
                FileClose(fileNo)

                Return True
            Catch ex As Exception
                errorBuffer = Logger.FixIt.ErrorDetails(ex)
                ' Besides filling errorBuffer, failures are also reported through
                ' Logger.Wrapper.ShowError.
                SysaLix.Common.Logger.Wrapper.ShowError(errorBuffer, Constants.MessageType.Errors, False, False, False)
                Return False
            Finally
                ' FileClose runs again here so the file number is released when PrintLine fails.
                FileClose(fileNo)
            End Try
        End Function
        ''' 
        ''' <summary>
        ''' Осуществляем запись в файл если его нет то создаём
        ''' </summary>
        ''' <param name="fileName"> обязательный </param>
        ''' <param name="contents"> обязательный, абязательный, <> "" </param>
        ''' <param name="encoding"> обязательный </param>
        ''' <param name="isAppend">false - перезаписываем файл обновляем(не обязательный параметр по умолчанию false) </param>
        ''' <param name="errorBuffer"> не обязательный </param>
        ''' <returns> Выходной параметр </returns>
        ''' <remarks></remarks>
        Public Shared Function WriteFile( _
            ByVal fileName As String, _
                ByVal contents As String, _
            ByVal encoding As System.Text.Encoding, _
            Optional ByVal isAppend As Boolean = False, _
            Optional ByRef errorBuffer As String = "") As Boolean

            ' Nothing or empty contents return False and leave any existing file as it was.
            If fileName Is Nothing Then
                Return False
            ElseIf contents Is Nothing Then
                Return False
            ElseIf contents = "" Then
                Return False
            End If

            Dim fileNo As Integer
            fileNo = FreeFile()

            If File.Exists(fileName) Then
                File.SetAttributes(fileName, FileAttributes.Normal)
            End If
            CreateDir(Path.GetDirectoryName(fileName))

            Try
                ' isAppend False replaces the file. A new or emptied file starts with the
                ' encoding's preamble when it has one (3 bytes for UTF-8). Appending to a
                ' non-empty file adds no second preamble. FileToString counts on this 3-byte
                ' preamble when it compares lengths.
                Dim writer As New StreamWriter(fileName, isAppend, encoding)
                writer.Write(contents)
                writer.Close()
                Return True
            Catch ex As Exception
                errorBuffer = Logger.FixIt.ErrorDetails(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Осуществляем запись в файл если его нет то создаём
        ''' </summary>
        ''' <param name="encoding"> обязательный </param>
        ''' <param name="contents"> обязательный, <> "" </param>
        ''' <param name="errorBuffer">
        ''' не обязательный </param>
        ''' <param name="fileName"> обязательный </param>
        ''' <param name="isAppend"> не обязательный параметр по умолчанию false</param>
        ''' <remarks></remarks>
        Public Shared Function WriteEncodedFile( _
        ByVal fileName As String, _
            ByVal contents As String, _
        ByVal encoding As System.Text.Encoding, _
        Optional ByVal isAppend As Boolean = False, _
        Optional ByRef errorBuffer As String = "") As Boolean
            ' Unlike WriteFile, empty contents are accepted, and the parent folder is not created
            ' here.
            If fileName Is Nothing Then
                Return False
            ElseIf contents Is Nothing Then
                Return False
            End If

            Dim fs As StreamWriter = Nothing
            Try
                fs = New StreamWriter(fileName, isAppend, encoding)
                fs.Write(contents)
                Return True
            Catch ex As Exception
                Dim methodName As String
                methodName = MethodBase.GetCurrentMethod.Name
                errorBuffer = Strings.ErrorIn & methodName & " " + Strings.TTWriteFile & vbCrLf & _
                                   Strings.ErrorDetails & "fileName = " & fileName.ToString & vbCrLf & _
                                "contents = " & contents.ToString & vbCrLf & _
                                "encoding = " & encoding.ToString & vbCrLf & _
                                "isAppend = " & isAppend.ToString & vbCrLf & _
                                "errorBuffer = " & errorBuffer.ToString & vbCrLf & _
                                   Logger.FixIt.ErrorDetails(ex)
            Finally
                If Not (fs Is Nothing) Then
                    fs.Flush()
                    ' Closing in Finally flushes the writer on every path.
                    fs.Close()
                    fs = Nothing
                End If
            End Try
        End Function

        Public Shared Function ReadFileStream(ByVal fileStream As FileStream) As String
            ' Puts the filename into the IO.StreamReader contructor, which accepts a
            ' string directly.  You could also put in "New FileStream(filename,
            ' FileMode.Open, FileAccess.Read)

            Dim fileBuffer As String = Nothing
            Dim SR As New StreamReader(fileStream)

            Try
                ' Reading starts at the beginning whatever the stream position was, so the stream
                ' must be seekable.
                SR.BaseStream.Seek(0, SeekOrigin.Begin)

                ' Each line is re-terminated with Environment.NewLine. LF endings come back as
                ' CRLF, and a final line break is always added. An empty stream returns Nothing
                ' rather than "".
                While SR.Peek > -1
                    fileBuffer += SR.ReadLine() + Environment.NewLine
                End While

                Return fileBuffer
            Catch ex As Exception
                Throw New Exception("Ошибка в ReadFile (Открывает переданный файли возввращает его содержимое " & _
                                    " как строку.)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "File(Полный путь файла) = " & fileStream.ToString & _
                                    vbCrLf + vbCrLf + vbCrLf + Logger.FixIt.ErrorDetails(ex))
            Finally
                ' Closing the reader also closes the FileStream passed in, so callers cannot use
                ' it afterwards.
                SR.Close()
            End Try
        End Function

        Public Shared Function AppendToFile( _
        ByVal fileName As String, _
        ByVal textToAppend As String) As Boolean

            Try
                Dim writer As StreamWriter
                ' AppendText creates a missing file and writes UTF-8 without a preamble.
                writer = File.AppendText(fileName)
                writer.Write(textToAppend)
                writer.Flush()
                writer.Close()
                Return True
            Catch ex As Exception
                Throw New SystemException( _
                "Error in  AppenToFile" & vbCrLf & _
                "Please verify that the filename is correct, and that you have read permissions for the desired directory." & vbCrLf & vbCrLf & _
                "Exception: " & ex.Message)
            End Try
        End Function

        Public Shared Sub AppendTextToFile1(ByVal fileName As String, ByVal textToAppend As String)
            ' Nothing or empty text leaves the file untouched.
            If (textToAppend Is Nothing) OrElse (textToAppend.Length = 0) Then Exit Sub

            Dim errorBuffer As String
            Dim temp As String

            Try
                ' Up to 7 write-access checks 100 ms apart, about 0.7 s in all. After that the
                ' method goes ahead even if the file is still busy. A missing file fails every
                ' check, so starting a new file always waits the full 0.7 s.
                For i As Integer = 0 To 6
                    errorBuffer = ""
                    If Not GetStatusFile(fileName, True, errorBuffer) Then
                        Thread.Sleep(100)
                    Else
                        Exit For
                    End If
                Next
                'We should really have a file locking mechanism
                errorBuffer = ""
                temp = FilesAndDir.FileToString(fileName, errorBuffer)
                ' A file that cannot be read is left as it is rather than rewritten with the appended text alone.
                If errorBuffer <> "" Then Throw New Exception(errorBuffer)
                FilesAndDir.WriteFile(fileName, temp + textToAppend, errorBuffer)
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.AppendTextToFile (добавляем текст к файлу)" & vbCrLf & _
                                "данные в момент ошибки" & vbCrLf & _
                                "fileName(Полный путь файла для добавления информациик нему.) = " & fileName.ToString & vbCrLf & _
                                "textToAppend(String to append to the file)" & vbCrLf + vbCrLf + vbCrLf + _
                                Logger.FixIt.ErrorDetails(ex))
            End Try
        End Sub

        Public Shared Function MoveFile(ByVal sourceFileName As String, ByVal destinationFileName As String) As Boolean
            Try
                ' CreateDirectory does nothing when the target folder exists.
                Directory.CreateDirectory(Path.GetDirectoryName(destinationFileName))
                If File.Exists(sourceFileName) Then
                    ' The destination is removed first because File.Move does not overwrite.
                    FileDelete(destinationFileName)
                    File.Move(sourceFileName, destinationFileName)
                    Return True
                End If
                ' A missing source returns False; other failures raise.
                Return False
            Catch ex As Exception
                Throw New Exception("Ошибка в MoveFile (Move an existing file to another location)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "sourceFileName(SourceFile to move.) = " & sourceFileName.ToString & vbCrLf & _
                                    "destFileName( Location to move it to.  Must be a fully qualified path.) = " & destinationFileName.ToString() + vbCrLf + vbCrLf + vbCrLf + Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        Public Shared Function MoveFileWithLock(ByVal sourceFileName As String, ByVal destinationFileName As String) As Boolean
            Dim sourceStream As FileStream = Nothing
            Try
                ' ReadWrite access with the default FileShare.Read keeps other writers out while
                ' the copy is made.
                sourceStream = New FileStream(sourceFileName, FileMode.Open, FileAccess.ReadWrite)
                ' A failed copy returns its error text; the source then stays where it is.
                If WriteStreamToFile(sourceStream, destinationFileName) <> "" Then Return False
                ' The source must be closed before FileDelete can remove it.
                sourceStream.Close()
                ' If the source cannot be deleted, the copy is removed again so the file exists in
                ' one place only.
                If Not FileDelete(sourceFileName) Then
                    FileDelete(destinationFileName)
                    Return False
                End If
                Return True
            Catch
                Return False
            Finally
                If Not (sourceStream Is Nothing) Then
                    sourceStream.Close()
                End If
            End Try
        End Function


        ''' 
        ''' <summary>
        ''' Переносим файлы в бекап
        ''' </summary>
        ''' <param name="sourceFolder">папка C:\eclePro\data\UnHandledEvents\Org </param>
        ''' <param name="destinationFolder">C:\eclePro\data\UnHandledEvents\Bkp\Org </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function MoveAllFilesToBackup(ByVal sourceFolder As String, ByVal destinationFolder As String) As Boolean
            Try
                Dim i As Int16
                Dim fileList() As String
                ' Only files directly in sourceFolder move; subfolders stay.
                fileList = Directory.GetFiles(sourceFolder)
                For i = 0 To UBound(fileList, 1)
                    If File.Exists(fileList(i)) Then ' Проверяем есть ли файл в папке
                        ' MoveFile replaces a same-named file in destinationFolder and creates
                        ' that folder when missing.
                        MoveFile(fileList(i), destinationFolder & "\" & Path.GetFileName(fileList(i)))
                    End If
                Next i
                Return True
            Catch ex As Exception
                Throw New Exception(Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        ''' 
        ''' <summary>
        ''' Copy an existing file to another location possibly overwriting a file
        ''' надо использовать следующую перегрузку CopyFile(ref fileSource, fileDestination, true)
        ''' </summary>
        ''' <param name="sourceFileName">Полный путь и имя файла источника</param>
        ''' <param name="destinationFileName">Полный путь и имя файла получателя</param>
        ''' <param name="overwrite">необязательный параметр по умолочанию true</param>
        ''' <returns>True - если всё успешно false - если чтото пошло наперекосяк</returns>
        ''' <remarks></remarks>
        Public Shared Function CopyFile(ByRef sourceFileName As String, ByVal destinationFileName As String, Optional ByVal overwrite As Boolean = False) As Boolean
            If sourceFileName Is Nothing Then Return False
            If destinationFileName Is Nothing Then Return False
            If Not File.Exists(sourceFileName) Then Return False
            If destinationFileName = "" Then Return False
            ' An identical destination string returns True without copying. The comparison is
            ' exact and case-sensitive.
            If destinationFileName = sourceFileName Then Return True

            Try
                Directory.CreateDirectory(Path.GetDirectoryName(destinationFileName))
                ' An older .bak is removed first because File.Move fails when its target exists.
                If File.Exists(destinationFileName & ".bak") Then File.Delete(destinationFileName & ".bak")
                ' The current destination is moved aside to destinationFileName & ".bak", for
                ' example "C:\out\a.txt.bak". If File.Copy then fails, the previous content stays
                ' in that .bak file and the exception is raised. Since the destination no longer
                ' exists at copy time, overwrite does not change the outcome.
                If File.Exists(destinationFileName) Then File.Move(destinationFileName, destinationFileName & ".bak")
                File.Copy(sourceFileName, destinationFileName, overwrite)
                ' The backup is dropped only after the copy succeeded.
                Call FileDelete(destinationFileName & ".bak")
                Return True
            Catch ex As Exception
                Throw New Exception("Error in FilesAndDir.CopyFile " & vbCrLf & _
                                    "details :" & vbCrLf & _
                                    "sourceFileName = " & sourceFileName.ToString & vbCrLf & _
                                    "destFileName = " & destinationFileName.ToString & vbCrLf & _
                                    "overwrite = " & overwrite.ToString & vbCrLf & _
                                    Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function


        ''' <summary>
        ''' Get the path to the folder containing all of the BasicHTML files.
        ''' </summary>
        ''' <param name="subKey">sub-key under localmachine having to do with basichtml, under prg files</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public Shared Function GetTemplatePath(ByVal subKey As String) As String
            ' Reads value TemplatePath from HKLM\SOFTWARE\subKey. A missing key makes OpenSubKey
            ' return Nothing, and the chained call raises NullReferenceException.
            Return CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey(subKey).GetValue("TemplatePath"))
        End Function


        ''' <summary>
        ''' Get environment info  as provided by the OS
        '''   Feb 22 2006 - found this bug, environment variables enumerated 
        '''   вход символьная строка, выход путь к папки АппДата или печать всёх переменных многострочный текст
        ''' </summary>
        ''' <param name="key">символьная строка переменной</param>
        ''' <param name="allEnvironment">многострочный текст</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public Shared Function GetEnvironmentInfo( _
                        ByVal key As String, _
                        Optional ByRef allEnvironment As String = "") As String

            Dim retStr As String = ""
            Dim userProfile As String = ""

            Dim envVars As IDictionary
            'Жесткий тип
            Dim entry As DictionaryEntry
            'Получает все переменные, заданные для этого процесса, как ЛОВАРЬ имя->значение.
            envVars = System.Environment.GetEnvironmentVariables()

            'IEnumerator -аналогичен итератору. Позволяет задать и получить несколько значения
            Dim myEnumerator As IDictionaryEnumerator = envVars.GetEnumerator()
            While myEnumerator.MoveNext()
                'Берем очередную запись и создаем из нее жесткий словарь
                entry = CType(myEnumerator.Current, DictionaryEntry)
                If entry.Key = key Then
                    retStr = CStr(entry.Value)
                End If
                If entry.Key = "USERPROFILE" Then
                    userProfile = CStr(entry.Value)
                End If
                ' The full listing is built only when the caller passes a non-empty
                ' allEnvironment, and that starting text stays in front.
                If allEnvironment <> "" Then
                    allEnvironment &= entry.Key & " = " & entry.Value & vbCrLf
                End If
            End While
            If (key = "APPDATA") And (retStr = "") Then
                retStr = userProfile & "\Application Data"
            End If

            Return retStr
        End Function
        ''' <summary>
        ''' Внутри();
        ''' </summary>
        ''' <param name="Info">символьная строка</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public Shared Function GetCurrentCultureInfo(ByVal Info As String) As String
            Dim ci As System.Globalization.CultureInfo
            ci = System.Globalization.CultureInfo.CurrentCulture

            ' Only "CurrencyDecimalSeparator" is supported, taken from the current culture. Any
            ' other Info gives "".
            Select Case Info
                Case "CurrencyDecimalSeparator"
                    Return ci.NumberFormat.CurrencyDecimalSeparator
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Gets the file size of a file on disk in bytes
        '''   возвращаем размер файла
        ''' </summary>
        ''' <param name="fileName">Полный путь файла</param>
        ''' <remarks></remarks>
        Public Shared Function GetFileSize(ByVal fileName As String) As Long
            ' Nothing or a missing file gives 0, the same as an empty file.
            If fileName Is Nothing Then Return 0
            If Not (File.Exists(fileName)) Then Return 0

            Try
                Dim info As New FileInfo(fileName)
                Return info.Length
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.GetFileSize (Возвращаем размер файла)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "FileName(Полный путь файла) = " & fileName.ToString() & _
                                    vbCrLf + Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        ''' <summary>
        ''' Удаляет все старые и неиспользуемые файлы
        ''' </summary>
        ''' <param name="path"></param>
        ''' <param name="pattern"></param>
        ''' <param name="numberKeep"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function DeleteOldFiles(ByRef path As String, ByVal pattern As String, ByVal numberKeep As Int16) As Boolean
            Try
                Dim fileList() As String
                Dim i As Int16
                ' Only files directly in path are matched against pattern.
                fileList = Directory.GetFiles(path, pattern)
                If fileList.GetUpperBound(0) + 1 > numberKeep Then
                    ' Array.Sort orders by name using the current culture's comparison, not by
                    ' file time. The files kept are the last ones in that order, which stands for
                    ' age only when names sort by date.
                    Array.Sort(fileList)
                    If fileList.GetUpperBound(0) - numberKeep >= 0 Then
                        ' Worked: 7 matches with numberKeep 3 give an upper bound of 6, so indices
                        ' 0 to 3 are deleted and 3 files remain. numberKeep 0 deletes every match.
                        ' Failures on single files are ignored.
                        For i = 0 To CType(CInt(fileList.GetUpperBound(0)) - numberKeep, Int16)
                            FileDelete(fileList(i))
                        Next i
                    End If
                End If

                Return True
            Catch ex As Exception
                ' On failure path is overwritten with the error text, which is why it is ByRef.
                path = Logger.FixIt.ErrorDetails(ex)
                Return False
            End Try
        End Function

        ''' 
        ''' <summary>
        ''' Call recursively through directory tree and make a list of all files
        '''   Вызываем рекурсивно через дерево каталог и сделать список всех файлов.
        ''' </summary>
        ''' <param name="dirPath">папка из которой собираем список</param>
        ''' <param name="arrList">выходной параметр массив данных , передача по ссылке</param>
        ''' <param name="isRecursion">1 - подпапки включаем в поиск, 0 - только в директории</param>
        ''' <param name="pattern">Фильтр файлов для поиска по умолчанию *.*</param>
        ''' <param name="errorString">не обязательный</param>
        ''' <returns>true - успешно false - произошла ошибка</returns>
        ''' <remarks>Осуществляем возврат по ссылке</remarks>
        Public Shared Function GetFilesListRecursion(ByVal dirPath As String, ByRef arrList As ArrayList, _
                                                     Optional ByVal isRecursion As IsRecursion = IsRecursion.TrueRecursion, _
                                                     Optional ByVal pattern As String = "*.*", _
                                                     Optional ByRef errorString As String = "") As Boolean
            ' A path naming a file is added as it is, and nothing is searched.
            If File.Exists(dirPath) Then
                arrList.Add(dirPath)
                Return True
            End If
            Try
                ' arrList must already exist. Entries are appended and never cleared, so repeated
                ' calls accumulate duplicates.
                Dim files() As String = Directory.GetFiles(dirPath, pattern)
                Dim fileCounter As Int16
                ' массив список всех файлов в дирректории
                For fileCounter = 0 To files.GetUpperBound(0)
                    arrList.Add(files(fileCounter))
                Next
                If isRecursion = IsRecursion.FalseRecursion Then
                    Return True
                ElseIf Not Directory.Exists(dirPath) Then
                    Return True
                End If
                '' В DIR помещаем все папки в данной директории
                Dim subDirs() As String
                subDirs = Directory.GetDirectories(dirPath)
                Dim i As Int32
                For i = 0 To subDirs.Length - 1
                    ' Errors in subfolders are appended to errorString while the result stays
                    ' True, so callers must check errorString as well.
                    GetFilesListRecursion(subDirs(i), arrList, IsRecursion.TrueRecursion, pattern, errorString)
                Next
                Return True
            Catch ex As Exception
                errorString = errorString & Logger.FixIt.ErrorDetails(ex)
                Return False
            End Try
        End Function

        Public Shared Function GetFilesListByFilter(ByVal pathName As String, ByRef arrList As ArrayList, _
                                                   Optional ByVal isRecursion As IsRecursion = IsRecursion.TrueRecursion, _
                                                   Optional ByVal filter As String = ".*", _
                                                   Optional ByRef errorString As String = "", _
                                                   Optional ByRef mask As String = "", Optional ByVal isFullPathOrName As Boolean = True) As Boolean
            If File.Exists(pathName) Then
                arrList.Add(pathName)
                Return True
            End If
            Try
                Dim files() As String
                ' filter is a space-separated list of extensions, each searched as "*" &
                ' extension. ".txt .xml" gives "*.txt" and "*.xml", and the default ".*" gives
                ' "*.*". A file matched by two entries is added twice. GetFiles with a
                ' three-letter extension such as "*.htm" also returns ".html" files.
                Dim aFilters() As String = filter.Split(" "c)

                For currFilter As Byte = 0 To CByte(aFilters.Length - 1)
                    files = Directory.GetFiles(pathName, "*" & aFilters(currFilter))
                    Dim fileCounter As Int16
                    ' массив список всех файлов в дирректории
                    ' Only add files which meet the filter to the list.
                    For fileCounter = 0 To files.GetUpperBound(0)
                        ' mask is a substring test on the full path; the default "" matches every
                        ' file.
                        If files(fileCounter).IndexOf(mask) >= 0 Then
                            If isFullPathOrName Then
                                arrList.Add(files(fileCounter))
                            Else
                                arrList.Add(Path.GetFileName(files(fileCounter)))
                            End If
                            '\\тут добавляем в массив имя файла с расширением
                        End If
                    Next
                Next

                If isRecursion = IsRecursion.FalseRecursion Then
                    Return True
                ElseIf Not Directory.Exists(pathName) Then
                    Return True
                End If
                '' В DIR помещаем все папки в данной директории
                Dim subDirs() As String
                subDirs = Directory.GetDirectories(pathName)
                Dim i As Int32
                For i = 0 To subDirs.Length - 1
                    GetFilesListByFilter(subDirs(i), arrList, IsRecursion.TrueRecursion, filter, errorString, mask, isFullPathOrName)
                Next
                Return True
            Catch ex As Exception
                errorString = errorString & "GetFilesListByFilter: " & Logger.FixIt.ErrorDetails(ex)
                Return False
            End Try
        End Function

        Public Shared Function GetFoldersListRecursion(ByVal dirPath As String, ByRef arrList As ArrayList, _
                                                     Optional ByVal isRecursion As IsRecursion = IsRecursion.TrueRecursion, _
                                                     Optional ByVal pattern As String = "*", _
                                                     Optional ByRef errorString As String = "") As Boolean
            Try
                ' pattern filters the folders added at each level, but recursion enters every
                ' subfolder. Matching folders deep below non-matching ones are therefore found
                ' too. A missing dirPath raises in GetDirectories and returns False.
                Dim dirs() As String = Directory.GetDirectories(dirPath, pattern)
                Dim dirCounter As Int16
                For dirCounter = 0 To dirs.GetUpperBound(0)
                    arrList.Add(dirs(dirCounter))
                Next
                If isRecursion = IsRecursion.FalseRecursion Then
                    Return True
                ElseIf Not Directory.Exists(dirPath) Then
                    Return True
                End If
                '' В DIR помещаем все папки в данной директории
                Dim subDirs() As String
                subDirs = Directory.GetDirectories(dirPath)
                Dim i As Int32
                For i = 0 To subDirs.Length - 1
                    GetFoldersListRecursion(subDirs(i), arrList, IsRecursion.TrueRecursion, pattern, errorString)
                Next
                Return True
            Catch ex As Exception
                errorString = errorString & Logger.FixIt.ErrorDetails(ex)
                Return False
            End Try
        End Function
        ''' 
        ''' <summary>
        ''' Из потока создаю файл.
        ''' </summary>
        ''' <param name="myStream">Объект steam</param>
        ''' <param name="fileName">Полный путь файла</param>
        ''' <returns>Описание ошибки или при успешном создании ""</returns>
        ''' <remarks></remarks>
        Public Shared Function WriteStreamToFile(ByVal myStream As Stream, ByVal fileName As String) As String

            ' Create a new file in write-only mode.
            If File.Exists(fileName) Then
                ' An existing target is deleted so CreateNew can open it. Failures here and in
                ' File.Open raise, while errors during copying come back as text.
                File.Delete(fileName)
            End If
            Dim fs As New BinaryWriter(File.Open(fileName, FileMode.CreateNew))

            ' Create the buffer and index variables.
            Dim myBuffer(1023) As Byte
            Dim bytesRead As Integer = 1
            Try
                ' Streams shorter than the 1024-byte buffer are copied with a single read.
                If (myStream.Length < myBuffer.Length) Then
                    bytesRead = myStream.Read(myBuffer, 0, myBuffer.Length)
                    fs.Seek(0, SeekOrigin.Begin)
                    fs.Write(myBuffer, 0, CInt(myStream.Length))
                    fs.Close()
                    Return ""
                End If
                Dim currentByte As Integer
                Do While bytesRead > 0

                    bytesRead = myStream.Read(myBuffer, 0, myBuffer.Length)
                    currentByte += bytesRead
                    If bytesRead = 0 Then Exit Do
                    ' Write to the new data to the file.
                    fs.Seek(currentByte - bytesRead, SeekOrigin.Begin)
                    fs.Write(myBuffer, 0, bytesRead)

                Loop
                fs.Close()
                Return ""
            Catch ex As Exception
                ' Success returns "" and failure the error text; nothing is thrown past this
                ' point.
                Return _
                    "Ошибка в WriteFileStream (Из потока создаю файл.)" & vbCrLf & _
                    "данные в момент ошибки" & vbCrLf & _
                    "myStream(Объект steam) = " & myStream.ToString & vbCrLf & _
                    "fileName(Полный путь файла) = " & fileName.ToString & vbCrLf + vbCrLf + vbCrLf + _
                         Logger.FixIt.ErrorDetails(ex)
            End Try

        End Function
        ''' 
        ''' <summary>
        ''' проверяет содержит ли имя файла перечисленное в фильтре расмирения
        ''' </summary>
        ''' <param name="fileName">Полный путь файла /  имя файла</param>
        ''' <param name="filter">Фильтр расширений </param>
        ''' <param name="filterOn">Подверждение фильтра</param>
        ''' <param name="separator">Разделитель расширений по умолчанию пробел</param>
        ''' <returns> false / true </returns>
        ''' <remarks></remarks>
        Public Shared Function AcceptFile(ByVal fileName As String, ByVal filter As String, ByVal filterOn As Boolean, Optional ByVal separator As String = " ") As Boolean
            Try
                Dim ext As String = Path.GetExtension(fileName)

                Dim L As Short
                Dim filters() As String
                ' filter is split on separator, a space by default. Each part is a VB Like pattern
                ' matched against the extension with its dot, both upper-cased so case is ignored.
                ' Worked: "Report.TXT" with filter ".txt .x*" gives ".TXT" Like ".TXT", True. A
                ' file without an extension has "" and matches only patterns such as "" or "*".
                filters = Split(filter, separator)

                AcceptFile = False

                For L = 0 To filters.GetUpperBound(0)
                    If UCase(ext) Like UCase(filters(L)) Then
                        AcceptFile = True
                        Exit For
                    End If
                Next

                ' filterOn False inverts the result, turning filter into an exclusion list.
                If filterOn = True Then
                    AcceptFile = (AcceptFile = True)
                Else
                    AcceptFile = (AcceptFile = False)
                End If
            Catch ex As Exception
                Throw New Exception(Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        ''' 
        ''' <summary>
        ''' Из полного пути файла возвращаю только имя родительской папки.
        ''' </summary>
        ''' <param name="fileName">Полное имя файла</param>
        ''' <returns>имя родительской папки.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetParentDirectoryName(ByVal fileName As String) As String
            Try
                Dim parentDirectory As String = Path.GetDirectoryName(fileName)
                ' Worked: "C:\a\b\f.txt" gives parent "C:\a\b", so the result is "b". For a file
                ' directly under a drive root the result is "".
                Return Path.GetFileName(parentDirectory)
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.GetParentDirectoryName (Из полного пути файла возвращаю только " & _
                                    "имя родительской папки)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "fileName( Полное имя файла ) = " & fileName.ToString + vbCrLf + _
                                    vbCrLf + Logger.FixIt.ErrorDetails(ex))
            End Try

        End Function

        Public Shared Function GetRelativePathFromCurrentFile( _
                        ByVal fileName As String, _
                        ByVal fileReference As String, _
                        ByRef rootPath As String) As String

            'Returns the relative path from a given filename, and a file reference.
            ' This becomes something to the effect of ../file.ext, etc.
            Dim strOut As String
            ' A Nothing or empty rootPath returns "".
            If (rootPath Is Nothing) OrElse (rootPath = "") Then Return ""
            ' A file referring to itself gets "", so no self-link is built.
            If (fileName = fileReference) Then Return "" 'This is so that we do not return links to ourself
            Dim subPath As String = ""
            Dim L As Int16
            Dim i As Int16

            Try
                ' A reference that does not contain rootPath is returned unchanged, backslashes
                ' included. The search is ordinal and case-sensitive, and it finds rootPath
                ' anywhere in the string, not only at its start.
                If fileReference.IndexOf(rootPath, StringComparison.Ordinal) = -1 Then
                    Return fileReference
                End If

                'Finding which controller this guy belongs in child/parent depth.
                'Also, MULTIPLES MUST have been dealt with in a previous step.

                If fileName <> "" Then
                    subPath = Path.GetDirectoryName(fileName).Replace("/", "\")
                    'Strip out the root portion
                    subPath = Mid(subPath, Len(rootPath) + 1)
                End If

                ' Each pass drops one leading segment, so L ends as the number of folder levels
                ' below rootPath. Worked: rootPath "C:\site", fileName "C:\site\a\b\page.htm" and
                ' fileReference "C:\site\img\x.png" leave the remainder "\a\b". That gives L = 2
                ' and the result "../../img/x.png". With rootPath "C:\site\" the remainder is
                ' "a\b" and L drops to 1, so rootPath is expected without a trailing backslash. An
                ' empty fileName gives L = 0, a path relative to rootPath itself.
                For L = 0 To CType(Len(subPath), Int16)
                    'If we see a backslash, add a level, otherwise exit
                    If InStr(subPath, "\", CompareMethod.Binary) <= 0 Then Exit For 'Discontinue this process
                    subPath = Mid(subPath, InStr(subPath, "\", CompareMethod.Binary) + 1)
                Next

                'At this point, we should have the difference between the rootPath and the fileName's path
                'strOut will be "../" 
                strOut = ""
                For i = 1 To L
                    strOut &= "../"
                Next

                'Strip out the dir
                strOut = strOut & fileReference.Replace(rootPath & "\", "")

                'Replace all /'s with slash
                strOut = strOut.Replace("\", "/")

                ' rootPath & "\" is stripped wherever it occurs, and every backslash becomes a
                ' forward slash for use in links.
                Return strOut
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.GetRelativePathFromCurrentFile (Получить относительный путь файла(fileReference) от РУТА для" & _
                                    "текущего файла (filename))" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "fileName( Файл из которого ссылаются ) = " & fileName.ToString & vbCrLf & _
                                    "fileReference( Путь к файлу, на что ссылаются ) = " & fileReference.ToString & vbCrLf & _
                                    "rootPath( Корень проекта, относительно которого строятся относительные пути ) = " & rootPath.ToString + vbCrLf + vbCrLf + _
                                    Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

        Public Shared Function BackToRoot(ByVal pathName As String, ByVal up As Integer) As String
            'Deteremine how many levels to go up by.  If the path is not
            'deep enough, then nothing is returned.
            Dim i As Int16
            Dim slashPos As Int16

            If pathName Is Nothing Then Return ""
            If pathName = "" Then Return ""
            ' Worked: "C:\a\b\" with up 2 trims to "C:\a\b", then "C:\a", then "C:". up 3 returns
            ' "" since no backslash is left, and up 0 or less returns the trimmed path.
            pathName = pathName.TrimEnd("\"c)
            Try
                For i = 1 To CType(up, Int16)
                    slashPos = CType(InStrRev(pathName, "\"), Int16)
                    If slashPos = 0 Then
                        Return ""
                    Else
                        pathName = Mid(pathName, 1, slashPos - 1)
                    End If
                Next
                Return pathName
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.BackToRoot (получаю путь папки и сколько раз надо по ней подняться, " & _
                                    "возвращаю новый путь)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "pathName(Путь паки в которой надо подняться) = " & pathName.ToString & vbCrLf & _
                                    "up(Сколько раз надо подняться) = " & up.ToString + vbCrLf + vbCrLf + _
                                    Logger.FixIt.ErrorDetails(ex))

            End Try


        End Function

        ''' <summary>
        ''' Append a termial backslash to a path name
        '''   Добавляем одно к пути папки.
        ''' </summary>
        ''' <param name="folderPath">Путь к папки в ней оставляем обратные одинарные ковычки</param>
        ''' <returns>путь с обратными ковычками</returns>
        ''' <remarks></remarks>
        Public Shared Function AppendTerminalBackSlash(ByVal folderPath As String) As String
            ' Trailing backslashes collapse to one: "C:\x\\" and "C:\x" both give "C:\x\". Nothing
            ' raises NullReferenceException, and "" gives "\".
            Return folderPath.TrimEnd("\"c) & "\"
        End Function
        ''' <summary>
        ''' GetSafeFileName - Делаем безопасным имя файла, все минусовые символы для имени файла удаляются
        '''   Used to make a fileName safe to write to disk.  All of the
        '''   bad file characters are removed including commas
        ''' </summary>
        ''' <param name="fileName">Имя файла</param>
        ''' <returns>Готовое имя файла в замену чево то одного правильного или пустота</returns>
        ''' <remarks></remarks>
        Public Shared Function GetSafeFileName(ByVal fileName As String) As String
            Dim charr() As String
            Dim L As Int16


            Try
                ' The list is split on commas, so the comma is not in it and is removed by the
                ' final Replace. Worked: "a:b,c?.txt" becomes "abc.txt", and a name made only of
                ' listed characters becomes "".
                charr = Split(">,<,&,/,\,:,|,?,*,""", ",")
                For L = 0 To UBound(charr)
                    fileName = Replace(fileName, charr(L), "")
                Next L
                Return Replace(fileName, ",", "")
            Catch ex As Exception
                Throw New Exception("Ошибка в FilesAndDir.GetSafeFileName (Все плохие символы для имени файла - удаляются)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "fileName( Имя файла ) = " & fileName.ToString + vbCrLf + vbCrLf + vbCrLf + Logger.FixIt.ErrorDetails(ex))
            End Try


        End Function

        ''' <summary>
        ''' IsBadFileName - делаем проверки чтобы на пустить имя вместе с юрл или полным путём в виндоусе
        ''' </summary>
        ''' <param name="fileName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsBadFileName(ByVal fileName As String) As Boolean
            Dim methodName As String
            Const charsString As String = ">,<,&,/,\,:,|,?,*,"""
            Dim badChars() As String
            Dim L As Short


            Try
                badChars = Split(charsString, ",")
                For L = 0 To UBound(badChars)
                    ' Returns True at the first listed character and False when none occurs, so
                    ' True means the name is bad. Commas are not tested here, unlike in
                    ' GetSafeFileName.
                    If fileName.IndexOf(badChars(L)) >= 0 Then
                        Return True
                    End If
                Next L

                Return False
            Catch ex As Exception
                methodName = MethodBase.GetCurrentMethod.Name
                Throw New Exception("ErrorIn " & methodName & " " + _
                                    vbCrLf & _
                                    "Details :" & vbCrLf & _
                                    "fileName = " & fileName.ToString & vbCrLf & vbCrLf & _
                                    Logger.FixIt.ErrorDetails(ex))
            End Try
        End Function

    End Class

End Namespace
