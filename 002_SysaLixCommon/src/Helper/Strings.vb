' Static string, array and collection helpers for a Windows Forms program. They split and trim by
' multi-character separators, apply lists of replacement pairs, and convert between strings, byte
' arrays, arrays, ArrayLists and Hashtables. They also transliterate and shift Cyrillic text, and
' handle small formatting jobs such as time stamps, HTML escaping and hexadecimal output.
' GetArrayReplacements, ReplaceUserInputByTableValue, CountSubstringInString and StringToArray
' build on the class's own Split and Trim, so they inherit Split's rules about seed arrays, empty
' pieces and trailing separators. The class keeps no shared state. Most methods wrap failures in a
' new Exception whose text adds FixIt.ErrorDetails and often the inputs, while FillComboByKey,
' FillCombo, SortByList and UTF8CyrToWinCyr report failure through a ByRef argument or their
' result instead.
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Windows.Forms

Imports SysaLix.Common.XML
Imports SysaLix.Common.Logger
Imports SysaLix.Common.IO
Imports SysaLix.Common.RegexExp

Namespace Helper
    Public Class Strings

        ''' <summary>
        ''' Turns a pair list into a two-column array. Row i holds the text before the first
        ''' listEqual in column 0 and everything after it in column 1, so "a=b, c=d" gives
        ''' {{"a","b"},{"c","d"}} and "k==v" gives key "k" with value "=v".
        ''' </summary>
        Public Shared Function GetArrayReplacements(ByVal replacement As String, Optional ByVal listSplitter As String = ",", Optional ByVal listEqual As String = "=") As String(,)
            Dim arrSplit As String() = {""}
            Try
                ' count is passed as -1 so the first piece overwrites the {""} seed. The trim
                ' string " " strips spaces around each pair, which is what lets ", " work between
                ' pairs.
                Split(replacement, listSplitter, arrSplit, -1, " ")
                ' The upper bound matches arrSplit, giving one row per pair with two columns.
                Dim arrReplacements(arrSplit.GetUpperBound(0), 1) As String
                For i As Integer = 0 To arrSplit.GetUpperBound(0)
                    ' A piece without listEqual makes IndexOf return -1 and Substring(0, -1)
                    ' throw, so the whole call fails through the Catch rather than skipping that
                    ' pair.
                    arrReplacements(i, 0) = arrSplit(i).Substring(0, arrSplit(i).IndexOf(listEqual))
                    arrReplacements(i, 1) = arrSplit(i).Substring(arrSplit(i).IndexOf(listEqual) + 1)
                Next
                Return arrReplacements
            Catch x As Exception
                Throw New Exception("Ошибка в getArrayReplacements (замен преобразую в  массив замен вида 0,0 на 0,1 1,0 на 1,1 2,0 на 2,1)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "replacement(Строка пар замен вида а=b, c=d, qr=y  и  т.д.) = " & replacement.ToString & vbCrLf & _
                                    vbCrLf & vbCrLf & _
                                    FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Applies each pair from replacement to line in list order, so later pairs see the output
        ''' of earlier ones: with "a=b, b=c", the line "a" becomes "b" and then "c".
        ''' </summary>
        Public Shared Function ReplaceUserInputByTableValue(ByVal line As String, _
                                                            ByVal replacement As String, _
                                                            Optional ByVal splitter As String = ",", _
                                                            Optional ByVal equal As String = "=") As String
            ' A replacement with no equal sign returns line untouched.
            If replacement = "" OrElse replacement.IndexOf(equal) = -1 Then Return line
            Try
                ' Parse errors from GetArrayReplacements, such as a piece with no equal sign,
                ' surface here and are wrapped again with this method's inputs.
                Dim arrReplacements(,) As String = GetArrayReplacements(replacement, splitter, equal)
                For i As Integer = 0 To arrReplacements.GetUpperBound(0)
                    ' String.Replace matches ordinally and case-sensitively. An empty key, as
                    ' produced by a pair like "=x", makes it throw into the Catch.
                    line = line.Replace(arrReplacements(i, 0), arrReplacements(i, 1))
                Next
                Return line
            Catch x As Exception
                Throw New Exception("Ошибка в replaceUserInputByTableValue (Замена в строке значений из списка.)" & vbCrLf & _
                                    "данные в момент ошибки" & vbCrLf & _
                                    "line(Строка в которой надо сделать замены) = " & line.ToString & vbCrLf & _
                                    "replacement(Список пар замен) = " & replacement.ToString & vbCrLf & _
                                    "splitter(Разделитель пар замен) = " & splitter.ToString & vbCrLf & _
                                    "equal(Разделитель в паре, что на что менять) = " & equal.ToString & vbCrLf & _
                                    vbCrLf & vbCrLf & _
                                    FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Maps each character to one byte with Asc, which uses the current ANSI code page, giving
        ''' one byte per character. Nothing and "" both return Nothing.
        ''' </summary>
        Public Shared Function StringToBytes(ByVal buffer As String) As Byte()
            If buffer = Nothing OrElse buffer.Length = 0 Then Return Nothing
            Dim bytes As Byte() = New Byte(0 To buffer.Length - 1) {}
            Try
                For i As Integer = 0 To buffer.Length - 1
                    ' The Integer from Asc is narrowed to Byte here, so any result outside 0 to
                    ' 255 raises an overflow that the Catch wraps.
                    bytes(i) = Asc(buffer.Chars(i))
                Next
                Return bytes
            Catch x As Exception
                Throw New Exception("Ошибка в StringToBytes (преобразую в массив байт.)" & vbCrLf & _
                                        "данные в момент ошибки" & vbCrLf & _
                                        "buffer(Строка для преобразования) = " & buffer.ToString & vbCrLf & _
                                        vbCrLf & vbCrLf & _
                                        FixIt.ErrorDetails(x))
            End Try
        End Function

        ''' <summary>
        ''' Adds or subtracts two decimal numbers held as text and writes the result back into value
        ''' through ByRef as well as returning it. For example, "1.5", "+", "2" gives 3.5 written in
        ''' the current culture's format.
        ''' </summary>
        Public Shared Function AddNumber(ByRef value As String, ByVal operation As String, ByVal operand As String) As String
            Try
                ' Both operands have "." swapped for the separator that
                ' FilesAndDir.GetCurrentCultureInfo returns, because CDec parses with the current
                ' culture. Text that already uses that separator passes unchanged.
                value = value.Replace(".", FilesAndDir.GetCurrentCultureInfo("CurrencyDecimalSeparator"))
                operand = operand.Replace(".", FilesAndDir.GetCurrentCultureInfo("CurrencyDecimalSeparator"))
                Select Case operation
                    Case "+"
                        ' CDec fails on text that is not a number, including "", and the error
                        ' goes to the Catch.
                        value = (CDec(value) + CDec(operand)).ToString
                    Case "-"
                        value = (CDec(value) - CDec(operand)).ToString
                    Case Else
                        ' An unknown operation returns a message beginning with "False" instead of
                        ' throwing. By this point value has already had its separator replaced.
                        Return "False, не могу выполнить операцию " & operation & " над " & value & " и " & operand
                End Select
                Return value.ToString
            Catch x As Exception
                ' Unlike most methods here, the rethrow carries only FixIt.ErrorDetails and not
                ' the inputs.
                Throw New Exception(FixIt.ErrorDetails(x))
            End Try
        End Function

        ''' <summary>
        ''' Reads one key from the appSettings section of appConfigFile through AppSettings and
        ''' splits its text on separator, so "a|b|c" gives {"a","b","c"}.
        ''' </summary>
        Public Shared Function FillArrayByKey(ByRef appConfigFile As String, ByVal key As String, Optional separator As String = "|") As String()
            Dim settings As New AppSettings(appConfigFile, "appSettings")
            Dim list As String
            Try
                list = settings.GetValue(key)
                ' If GetValue returns Nothing, list.Split throws here. The rethrow keeps only the
                ' message text of the original exception.
                Return list.Split(separator)
            Catch x As Exception
                Throw New Exception(x.Message)
            End Try
        End Function
        ''' <summary>
        ''' Returns FillCombo's result. A failure shows only by appConfigFile being overwritten with
        ''' the error details.
        ''' </summary>
        Public Shared Function FillComboByKey(ByRef combo As ComboBox, ByRef appConfigFile As String, ByVal key As String, _
                                Optional separator As String = "|") As Boolean
            ' AppSettings is built outside the Try, so an exception from its constructor reaches
            ' the caller instead of being written into appConfigFile.
            Dim settings As New AppSettings(appConfigFile, "appSettings")
            Dim list As String
            Try
                list = settings.GetValue(key)
                ' FillCombo catches its own failures, so the Catch below sees only errors from
                ' GetValue. In that case the function ends without a Return and gives the default
                ' False.
                Return FillCombo(combo, list, separator)
            Catch x As Exception
                ' Лень в логи настраивать надеюсь программист сам разберется
                appConfigFile = FixIt.ErrorDetails(x)
            End Try
        End Function
        ''' <summary>
        ''' Replaces combo's items with trimmed pieces of list, then selects an item and writes the
        ''' selected item back into list through ByRef. Nothing or "" returns False and leaves combo
        ''' untouched.
        ''' </summary>
        Public Shared Function FillCombo(ByRef combo As ComboBox, ByRef list As String, Optional ByVal separator As String = "|") As Boolean
            If list Is Nothing OrElse list = "" Then Return False
            Try
                ' Clearing first means the combo holds only this list's pieces, even if a later
                ' step fails.
                combo.Items.Clear()
                Dim pieces As String() = list.Split(separator)
                Dim i As Short
                For i = 0 To pieces.GetUpperBound(0) - 1
                    combo.Items.Add(pieces(i).Trim)
                Next
                combo.SelectedIndex = pieces(i)
                list = combo.SelectedItem
                Return True
            Catch
                list = combo.SelectedItem
            End Try
        End Function

        ''' <summary>
        ''' Fills hashTable from strings of the form name, separator, value, creating the table when
        ''' Nothing is passed, and returns that same table. Keys already present keep their first
        ''' value, so later duplicates are dropped.
        ''' </summary>
        Public Shared Function ArrayToHashTable( _
                                                                                   ByVal array As String(), _
                                                                                   ByRef hashTable As Hashtable, _
                                                                                   Optional ByVal separator As String = "|", _
                                                                                   Optional ByVal isSeparatorDelete As Boolean = False, _
                                                                                   Optional ByVal isToLowerOr As String = "" _
                                                                                   ) As Hashtable

            ' Because hashTable is ByRef, a Nothing passed in is replaced by the new table in the
            ' caller's variable too.
            If hashTable Is Nothing Then hashTable = New Hashtable
            Dim name As String = String.Empty
            Dim value As String = String.Empty
            Try
                Dim indexOf As Short
                For i As Short = 0 To array.GetUpperBound(0)
                    If array(i) Is Nothing AndAlso array(i) = "" Then Continue For
                    ' indexOf > 0 needs at least one character before separator. A string with no
                    ' separator, or one that starts with it, goes to the Else branch and is stored
                    ' whole.
                    indexOf = array(i).IndexOf(separator, 0)
                    If indexOf > 0 Then
                        ' Only the exact values "", "tolower" and "toupper" set name. They change
                        ' the key's case and never the value's.
                        Select Case isToLowerOr
                            Case ""
                                name = array(i).Substring(0, indexOf)
                            Case "tolower"
                                name = array(i).Substring(0, indexOf).ToLower
                            Case "toupper"
                                name = array(i).Substring(0, indexOf).ToUpper
                        End Select
                        ' With isSeparatorDelete the value starts after separator; otherwise
                        ' separator stays at its front, so "a|1" gives "1" or "|1". Double quotes
                        ' are trimmed from both ends of the value either way.
                        If isSeparatorDelete Then
                            value = array(i).Substring(indexOf + 1).Trim(""""c)
                        Else
                            value = array(i).Substring(indexOf).Trim(""""c)
                        End If
                        If Not hashTable.ContainsKey(name) Then hashTable.Add(name, value)
                    Else
                        Select Case isToLowerOr
                            Case ""
                                name = array(i)
                            Case "tolower"
                                name = array(i).ToLower
                            Case "toupper"
                                name = array(i).ToUpper
                        End Select
                        ' With no separator, the value is the whole string with surrounding double
                        ' quotes trimmed, while the key keeps the quotes and takes the case
                        ' change. A quoted Ab with "tolower" gives a quoted ab key and the value
                        ' Ab.
                        value = array(i).Trim(""""c)
                        If Not hashTable.ContainsKey(name) Then hashTable.Add(name, value)
                    End If
                Next
                Return hashTable
            Catch x As Exception
                Throw New Exception(FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' ArrayList variant with no trimming or case options. An entry with separator after its
        ''' first character maps name to the rest, separator included, so "k|v" gives k to "|v". Any
        ''' other entry is both key and value, so "x" gives x to "x". The first occurrence of a key
        ''' wins.
        ''' </summary>
        Public Shared Function ArrayToHashTable(ByVal array As ArrayList, ByRef hashTable As Hashtable, Optional ByVal separator As String = "|") As Hashtable
            If hashTable Is Nothing Then hashTable = New Hashtable
            Dim name As String
            Dim value As String = ""
            Try
                Dim indexOf As Short
                Dim i As Integer
                For i = 0 To array.Count - 1
                    If array(i) Is Nothing AndAlso array(i) = "" Then Continue For
                    ' ArrayList items are Object, so IndexOf and Substring bind at run time. A
                    ' non-string item fails here and lands in the Catch.
                    indexOf = array(i).IndexOf(separator, 0)
                    If indexOf > 0 Then
                        name = array(i).Substring(0, indexOf)
                        value = array(i).Substring(indexOf)
                        If Not hashTable.ContainsKey(name) Then hashTable.Add(name, value)
                    Else
                        name = array(i)
                        If Not hashTable.ContainsKey(name) Then hashTable.Add(name, name)
                    End If
                Next
                Return hashTable
            Catch x As Exception
                Throw New Exception(FixIt.ErrorDetails(x))
            End Try
        End Function

        ''' <summary>
        ''' Copies each item's ToString into a new String array of the same length. An empty list
        ''' returns Nothing rather than an empty array, and a Nothing item makes ToString throw into
        ''' the Catch.
        ''' </summary>
        Public Shared Function ArrayListToArray(ByVal arrList As ArrayList) As String()
            If arrList.Count < 1 Then Return Nothing
            Dim list As String() = New String(arrList.Count - 1) {}
            Dim i As Short
            Try
                For i = 0 To arrList.Count - 1
                    list(i) = arrList(i).ToString
                Next
                Return list
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.ArrayListToArray (ArrayList преобразую в матрицу строк)" & vbCrLf & _
                    "данные в момент ошибки" & vbCrLf & _
                    "arrList(Взодной ArrayList) = " & arrList.ToString & vbCrLf & _
                    vbCrLf & vbCrLf & _
                    FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Copies the non-empty strings in order into a new array, growing it by one slot per kept
        ''' item, and sorts it when isSort is True. {"b", "", Nothing, "a"} gives {"b","a"}, or
        ''' {"a","b"} when sorted.
        ''' </summary>
        Public Shared Function RemoveEmptyLinesFromArray(ByVal arrItems As String(), ByVal isSort As Boolean) As String()
            If arrItems Is Nothing OrElse arrItems.Length = 0 Then Return Nothing
            ' The array starts with one Nothing slot. Input with no non-empty strings therefore
            ' returns a one-element array holding Nothing, not an empty array.
            Dim list As String() = New String(0) {}
            ' j starts at -1 so the first kept item goes into slot 0, reusing the initial slot.
            Dim j As Short = -1
            Try
                For i As Short = 0 To arrItems.GetUpperBound(0)
                    If arrItems(i) Is Nothing OrElse arrItems(i) = "" Then Continue For
                    j += 1
                    ReDim Preserve list(j)
                    list(j) = arrItems(i)
                Next
                ' Array.Sort uses the default string comparer, which compares with the current
                ' culture.
                If isSort Then Array.Sort(list)
                Return list
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.RemoveEmptyLinesFromArray (масива удаляем все пустые и Nothing строки)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "arrItems()( Массив строк )  " & _
                            "isSort( При TRUE возвращаем отсортированный массив ) = " & isSort.ToString & vbCrLf & _
                            vbCrLf & FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Flattens a Hashtable into strings. With separator "?" each element is just the key;
        ''' otherwise it is key, separator and value joined, so a=1 with "=" gives "a=1" and with
        ''' the default "" gives "a1". Element order follows Hashtable enumeration, not insertion
        ''' order.
        ''' </summary>
        Public Shared Function HashTableToArray(ByVal hashTable As Hashtable, Optional ByVal separator As String = "") As String()
            Dim list(hashTable.Count - 1) As String
            Dim j As Short = 0
            Try
                Dim en As IDictionaryEnumerator = hashTable.GetEnumerator()
                While en.MoveNext()
                    ' separator is compared with the character '?', so only a separator of exactly
                    ' "?" switches to keys only.
                    If separator = "?"c Then
                        list(j) = en.Key
                    Else
                        ' Keys and values are Object, so + is resolved at run time; for string
                        ' keys and values it concatenates.
                        list(j) = en.Key + separator + en.Value
                    End If
                    j += 1
                End While
                Return list
            Catch x As Exception
                Throw New Exception(FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Lists the Hashtable's keys, or with isValuePresent, arrayListPair copies of each key and
        ''' value. Order follows Hashtable enumeration.
        ''' </summary>
        Public Shared Function HashTableToArrayList( _
                                                    ByVal hashTable As Hashtable, _
                                                    Optional ByVal isValuePresent As Boolean = False) As ArrayList
            Dim list As New ArrayList
            ' One pair variable is reused for every entry. Because arrayListPair is a structure,
            ' each Add boxes a separate copy, so later entries do not overwrite earlier ones in
            ' the list.
            Dim pair As New arrayListPair
            Dim en As IDictionaryEnumerator = hashTable.GetEnumerator()
            Try
                While en.MoveNext()
                    ' A key whose text is "" never appears in the result, in either mode.
                    If en.Key.ToString = "" Then Continue While
                    ' Assigning the Object key and value to the String fields converts them at run
                    ' time.
                    pair.key = en.Key
                    pair.value = en.Value
                    If isValuePresent Then
                        list.Add(pair)
                    Else
                        list.Add(en.Key)
                    End If

                End While
                Return list
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.HashTableToArrayList (hashTable преобразуем в массив строк.)" & vbCrLf & _
                        "данные в момент ошибки" & vbCrLf & _
                        "hashTable(HashTable) = " & hashTable.ToString & vbCrLf & _
                        vbCrLf & vbCrLf & _
                        FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Reorders arrList in place, and the caller sees the change because arrays are references.
        ''' For each key in list, the first entry from position x onward that starts with key &amp;
        ''' addString is swapped into position x. Example: {"b|2","a|1"} with {"a","b"} gives
        ''' {"a|1","b|2"}.
        ''' </summary>
        Public Shared Function SortByList(ByVal arrList As String(), ByVal list As String(), Optional ByVal addString As String = "|") As Boolean
            Try
                Dim x, y As Short
                Dim tmp As String
                For x = 0 To list.GetUpperBound(0)
                    For y = x To arrList.GetUpperBound(0)
                        ' The entry must start with the key. A key with no matching entry leaves
                        ' position x as it is.
                        If arrList(y).IndexOf(list(x) + addString) = 0 Then
                            ' Swapping rather than shifting moves the entry displaced from x to y.
                            ' Entries not named in list end up in whatever order the swaps leave
                            ' them.
                            tmp = arrList(x)
                            arrList(x) = arrList(y)
                            arrList(y) = tmp
                            ' Exit For stops at the first match, so only one entry per key moves
                            ' and later entries with the same key stay where they are.
                            Exit For
                        End If
                    Next
                Next
                Return True
            Catch
                ' Any exception, such as a Nothing entry in arrList, returns False. The swaps
                ' already made stay in the caller's array.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds a time stamp from the current local time. Year, two-digit month and two-digit day
        ''' are joined by separator, followed by "_" and the long time string with colons turned
        ''' into hyphens, plus "-" and milliseconds when longFormat is True.
        ''' </summary>
        Public Shared Function DateYYYYMMDD( _
                                                               Optional ByVal separator As String = ".", _
                                                               Optional ByVal longFormat As Boolean = False _
                                                               ) As String

            Dim day As String = Date.Now.Day.ToString
            ' Padding keeps month and day at two digits, so day 7 becomes "07" and the date part
            ' sorts in date order.
            If day.Length = 1 Then
                day = "0" & day
            End If
            Dim month As String = Date.Now.Month.ToString
            If month.Length = 1 Then
                month = "0" & month
            End If
            Dim strDate As String = Date.Now.Year.ToString & separator & month & separator & day
            ' ToLongTimeString follows the current culture, so the shape of the time part,
            ' including any AM/PM marker, depends on the machine's settings.
            strDate &= "_" & Date.Now.ToLongTimeString.Replace(":", "-")
            ' Milliseconds are appended without padding, so 5 ms gives "-5", not "-005".
            If longFormat Then strDate &= "-" & Date.Now.Millisecond
            Return strDate
        End Function
        ''' <summary>
        ''' Strips the root from a path. A path that starts with "\\" and has no later "\\" loses
        ''' its first two characters, so "\\srv\share\f.txt" gives "srv\share\f.txt". A drive path
        ''' such as "C:\dir\f.txt" gives "dir\f.txt", and any other path returns "".
        ''' </summary>
        Public Shared Function GetPathWithoutDrive(ByVal path As String) As String
            ' In Visual Basic "\\" is two backslashes, not an escaped one. LastIndexOf returns 0
            ' only when the sole occurrence is at the start, and -1 when there is none.
            Dim slash As Short = path.LastIndexOf("\\")
            Dim drive As Short = path.LastIndexOf(":\")
            Try
                If slash = 0 Then
                    Return path.Substring(2)
                ElseIf drive = 1 Then
                    Return path.Substring(3)
                Else
                    Return ""
                End If
            Catch x As Exception
                Throw New Exception("Ошибка в GetPathWithoutDrive (Возвращаю путь без драйва и сети)" & vbCrLf & _
                        "данные в момент ошибки" & vbCrLf & _
                        "path(Путь к файлу) = " & path.ToString & vbCrLf & _
                        vbCrLf & vbCrLf & _
                        FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Rebuilds text from the UTF-8 bytes of buffer. For a few lead byte values it compares the
        ''' next one or two bytes against a fixed table and, on a match, emits that character and
        ''' skips those bytes. Every other byte is emitted through Chr. Errors set errorString
        ''' through ByRef and return "".
        ''' </summary>
        Public Shared Function UTF8CyrToWinCyr(ByVal buffer As String, Optional ByRef errorString As String = "") As String
            Dim UTF8 As New System.Text.UTF8Encoding
            Dim tmp As String = ""
            Dim ret As String = ""
            ' The loop works on the UTF-8 form of buffer, not on its UTF-16 code units.
            Dim arrBuffer() As Byte = UTF8.GetBytes(buffer)
            ' Returns buffer unchanged when its UTF-8 form is at most one byte longer than the
            ' text: "abc" gives 3 bytes with upper bound 2, and 3 >= 2.
            If buffer.Length >= arrBuffer.GetUpperBound(0) Then Return buffer
            ' last keeps the original upper bound, so the loop never visits the two padding bytes
            ' added next.
            Dim last As Integer = arrBuffer.GetUpperBound(0)
            ' Two zero bytes after the text let every lookahead (i + 1 or i + 2) read past its end.
            ReDim Preserve arrBuffer(last + 2)
            Try
                For i As Integer = 0 To last
                    ' Changing i inside the Select moves the For loop past the consumed
                    ' continuation bytes, because a Visual Basic For loop continues from the
                    ' changed variable.
                    Select Case arrBuffer(i)
                        Case 194 '0xC2
                            If arrBuffer(i + 1) = 152 Then tmp = "Ш" : i += 1
                            If arrBuffer(i + 1) = 160 Then tmp = "а" : i += 1
                            If arrBuffer(i + 1) = 164 Then tmp = "д" : i += 1
                            If arrBuffer(i + 1) = 166 Then tmp = "ж" : i += 1
                            If arrBuffer(i + 1) = 167 Then tmp = "з" : i += 1
                            If arrBuffer(i + 1) = 169 Then tmp = "й" : i += 1
                            If arrBuffer(i + 1) = 171 Then tmp = "л" : i += 1
                            If arrBuffer(i + 1) = 172 Then tmp = "м" : i += 1
                            If arrBuffer(i + 1) = 173 Then tmp = "н" : i += 1
                            If arrBuffer(i + 1) = 174 Then tmp = "о" : i += 1

                        Case 208 '0xD0
                            If arrBuffer(i + 1) = 130 Then tmp = "А" : i += 1
                            If arrBuffer(i + 1) = 131 Then tmp = "Б" : i += 1
                            If arrBuffer(i + 1) = 137 Then tmp = "К" : i += 1
                            If arrBuffer(i + 1) = 138 Then tmp = "М" : i += 1
                            If arrBuffer(i + 1) = 140 Then tmp = "Н" : i += 1
                            If arrBuffer(i + 1) = 139 Then tmp = "О" : i += 1
                            If arrBuffer(i + 1) = 143 Then tmp = "П" : i += 1
                            If arrBuffer(i + 1) = 142 Then tmp = "б" : i += 1
                            If arrBuffer(i + 1) = 136 Then tmp = "г" : i += 1
                            If arrBuffer(i + 1) = 129 Then tmp = "и" : i += 1
                            If arrBuffer(i + 1) = 132 Then tmp = "к" : i += 1
                            If arrBuffer(i + 1) = 135 Then tmp = "п" : i += 1
                            If arrBuffer(i + 1) = 176 Then tmp = "р" : i += 1
                            If arrBuffer(i + 1) = 177 Then tmp = "с" : i += 1
                            If arrBuffer(i + 1) = 177 Then tmp = "с" : i += 1
                            If arrBuffer(i + 1) = 178 Then tmp = "т" : i += 1
                            If arrBuffer(i + 1) = 179 Then tmp = "у" : i += 1
                            If arrBuffer(i + 1) = 180 Then tmp = "ф" : i += 1
                            If arrBuffer(i + 1) = 181 Then tmp = "х" : i += 1
                            If arrBuffer(i + 1) = 182 Then tmp = "ц" : i += 1
                            If arrBuffer(i + 1) = 183 Then tmp = "ч" : i += 1
                            If arrBuffer(i + 1) = 184 Then tmp = "ш" : i += 1
                            If arrBuffer(i + 1) = 185 Then tmp = "щ" : i += 1
                            If arrBuffer(i + 1) = 186 Then tmp = "ъ" : i += 1
                            If arrBuffer(i + 1) = 187 Then tmp = "ы" : i += 1
                            If arrBuffer(i + 1) = 188 Then tmp = "ь" : i += 1
                            If arrBuffer(i + 1) = 189 Then tmp = "э" : i += 1
                            If arrBuffer(i + 1) = 190 Then tmp = "ю" : i += 1
                            If arrBuffer(i + 1) = 191 Then tmp = "я" : i += 1

                        Case 209 ' 0xD1
                            If arrBuffer(i + 1) = 147 Then tmp = "Г" : i += 1
                            If arrBuffer(i + 1) = 146 Then tmp = "Р" : i += 1
                            If arrBuffer(i + 1) = 153 Then tmp = "Ъ" : i += 1
                            If arrBuffer(i + 1) = 154 Then tmp = "Ь" : i += 1
                            If arrBuffer(i + 1) = 156 Then tmp = "Э" : i += 1
                            If arrBuffer(i + 1) = 155 Then tmp = "Ю" : i += 1
                            If arrBuffer(i + 1) = 159 Then tmp = "Я" : i += 1
                            If arrBuffer(i + 1) = 158 Then tmp = "в" : i += 1

                        Case 210 ' 0xD2
                            If arrBuffer(i + 1) = 144 Then tmp = "е" : i += 1

                        Case 226 ' 0xE2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 154 Then tmp = "В" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 158 Then tmp = "Д" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 166 Then tmp = "Е" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 160 Then tmp = "Ж" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 161 Then tmp = "З" : i += 2
                            If arrBuffer(i + 1) = 130 AndAlso arrBuffer(i + 2) = 172 Then tmp = "И" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 176 Then tmp = "Й" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 185 Then tmp = "Л" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 152 Then tmp = "С" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 153 Then tmp = "Т" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 156 Then tmp = "У" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 157 Then tmp = "Ф" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 162 Then tmp = "Х" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 147 Then tmp = "Ц" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 148 Then tmp = "Ч" : i += 2
                            If arrBuffer(i + 1) = 132 AndAlso arrBuffer(i + 2) = 162 Then tmp = "Щ" : i += 2
                            If arrBuffer(i + 1) = 128 AndAlso arrBuffer(i + 2) = 186 Then tmp = "Ы" : i += 2

                    End Select
                    ' A set tmp means a table match. Otherwise Chr turns the current byte into a
                    ' character through the current ANSI code page.
                    If tmp <> "" Then ret &= tmp Else ret &= Chr(arrBuffer(i))
                    ' Resetting tmp stops a match at one position from carrying over to the next
                    ' byte.
                    tmp = ""
                Next
                Return ret
            Catch x As Exception
                ' errorString is an optional ByRef, so a caller that wants the details must pass a
                ' variable; others just see "" returned.
                errorString = FixIt.ErrorDetails(x)
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Escapes text for HTML and turns line breaks into &lt;br&gt;. With isHeader True it wraps
        ''' the result in a full page that declares the windows-1251 charset and a fixed style
        ''' sheet.
        ''' </summary>
        Public Shared Function TextToHtml(ByVal input As String, Optional ByVal isHeader As Boolean = True) As String
            Try
                ' & is escaped first so the & inside entities added by later steps, such as &nbsp;
                ' and &lt;, is not escaped again.
                input = Replace(input, "&", "&amp;")
                ' Only pairs of spaces change, so three spaces give "&nbsp;&nbsp; " and runs of
                ' spaces keep most of their width in a browser.
                input = Replace(input, "  ", "&nbsp;&nbsp;")
                input = Replace(input, "<", "&lt;")
                input = Replace(input, ">", "&gt;")
                input = Replace(input, Chr(34), "&quot;")
                ' CRLF is replaced before lone CR and LF, so a Windows line break becomes one
                ' <br>, not two.
                input = Replace(input, vbCrLf, "<br>")
                input = Replace(input, Chr(13), "<br>")
                input = Replace(input, Chr(10), "<br>")
                ' Without the header, the escaped text is returned bare for embedding in a larger
                ' page.
                If Not isHeader Then Return input
                Return "<html><head>" & vbCrLf & _
                                    "<meta http-equiv='Content-Type' content='text/html; charset=windows-1251'>" & _
                                    "<title>NewTitle</title>" & _
                                    "</head>" & _
                                    "<style>" & _
                                    ".csharpcode, .csharpcode pre" & _
                                    "{" & _
                                    vbTab & "font-size: small;" & _
                                    vbTab & "color: black;" & _
                                    vbTab & "font-family: Consolas, ""Courier New"", Courier, Monospace;" & _
                                    vbTab & "background-color: #ffffff;" & _
                                    vbTab & "/*white-space: pre;*/" & _
                                    "}" & _
                                    ".csharpcode pre { margin: 0em; }" & _
                                    ".csharpcode .rem { color: #008000; }" & _
                                    ".csharpcode .kwrd { color: #0000ff; }" & _
                                    ".csharpcode .str { color: #006080; }" & _
                                    ".csharpcode .op { color: #0000c0; }" & _
                                    ".csharpcode .preproc { color: #cc6633; }" & _
                                    ".csharpcode .asp { background-color: #ffff00; }" & _
                                    ".csharpcode .html { color: #800000; }" & _
                                    ".csharpcode .attr { color: #ff0000; }" & _
                                    ".csharpcode .alt {" & _
                                    vbTab & "background-color: #f4f4f4;" & vbTab & "width: 100%;" & vbTab & "margin: 0em;}" & _
                                    ".csharpcode .lnum { color: #606060; }" & _
                                    "</style>" & _
                                    "<body>" & vbCrLf & _
                                    input & vbCrLf & _
                                    "</body></html>"
            Catch x As Exception
                Throw New Exception(x.Message)
            End Try
        End Function
        ''' <summary>
        ''' Finds the first or last tag in input and, when tagsList contains it, cuts the input
        ''' around it. The tag, or "" when it is not allowed, is written back into input through
        ''' ByRef, and the cut text is returned.
        ''' </summary>
        Public Shared Function ValidateTag(ByRef input As String, ByVal tagsList As String, _
                                           Optional ByVal firstLast As Boolean = True) As String
            ' FindReplace is built on input's value here, before input is overwritten at the end.
            Dim fr As New RegexExp.FindReplace(input)
            Try
                Dim tag As String = ""
                Dim ret As String = input
                Select Case firstLast
                    Case True
                        ' The lazy pattern "<.*?>" runs from a "<" to the nearest ">", so it
                        ' matches a single tag like "<b>" rather than a span over several tags.
                        tag = fr.GetOneMatchByNumber("<.*?>", FindReplace.numberMatch.First, FindReplace.regexExpOptions.CMWC)
                        ' tagsList is searched as plain text, so any substring match counts. With
                        ' tagsList "<b>, <i>" and tag "<b>", input "<b>text</b>" returns
                        ' "text</b>".
                        If tagsList.IndexOf(tag) >= 0 Then
                            ret = input.Substring(input.IndexOf(tag) + tag.Length)
                        Else
                            tag = ""
                        End If
                    Case Else
                        tag = fr.GetOneMatchByNumber("<.*?>", FindReplace.numberMatch.Last, FindReplace.regexExpOptions.CMWC)
                        If tagsList.IndexOf(tag) >= 0 Then
                            ' For the last tag, everything from its last occurrence on is dropped:
                            ' with "</b>" allowed, "<b>text</b>" returns "<b>text".
                            ret = input.Substring(0, input.LastIndexOf(tag))
                        Else
                            tag = ""
                        End If
                End Select
                ' Callers read the tag from input after the call. "" means the tag was not in
                ' tagsList and ret is the unchanged input.
                input = tag
                Return ret
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.ValidateTag (Проверяем, что первый тег из списка разрешенных)" & vbCrLf & _
                    "данные в момент ошибки" & vbCrLf & _
                    "input(Проверяемая строка) = " & input.ToString & vbCrLf & _
                    "tagsList()(Список разрешенных тегов в виде <tag1>, <tag2>) = " & tagsList.ToString & vbCrLf & _
                    "firstLast()(Проверяем либо первый либо последний тег) = " & firstLast.ToString() & vbCrLf & _
                    vbCrLf & vbCrLf & _
                    FixIt.ErrorDetails(x))
            Finally
                fr = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Lowers the code of each character at or above 192, in place. Codes 240 and up drop by 16
        ''' and codes 192 to 239 drop by 64, so 200 becomes 136 and 245 becomes 229; lower codes
        ''' pass through.
        ''' </summary>
        Public Shared Function GetRusShift(ByVal input As String) As String
            Dim c As Byte
            Try
                For i As Integer = 0 To input.Length - 1
                    ' Asc reads the first character of the substring starting at i, giving that
                    ' character's ANSI code page value. c is a Byte, so a value outside 0 to 255
                    ' overflows into the Catch.
                    c = Asc(input.Substring(i))
                    If c >= 192 Then
                        If c >= 240 Then
                            ' The Mid statement overwrites one character of input in place without
                            ' changing its length, so positions stay in step with the loop.
                            Mid(input, i + 1, 1) = Chr(c - 16) 'eng
                        Else
                            Mid(input, i + 1, 1) = Chr(c - 64) ' pyc
                        End If
                    End If
                Next
                Return input
            Catch x As Exception
                Throw New Exception("Ошибка в Function GetRusShift" & vbCrLf & _
                              "Данные в момент возникновения ошибки" & vbCrLf & _
                              "input(Входная строка) = " & input.ToString & vbCrLf & _
                              vbCrLf & FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Counts non-overlapping occurrences as the number of split pieces minus one. For example,
        ''' "a,b,c" with "," gives 2. subString is appended so that the text always ends in one, and
        ''' a match at the very end still leaves a piece before it.
        ''' </summary>
        Public Shared Function CountSubstringInString(ByVal text As String, ByVal subString As String) As Integer
            ' Return Nothing from an Integer function gives 0. Null inputs, an empty subString and
            ' any text no longer than subString, including text equal to it, all count as 0.
            If text Is Nothing OrElse subString Is Nothing OrElse text.Length <= subString.Length OrElse subString = "" Then
                Return Nothing
            End If
            Dim arrString As String() = {""}
            Try
                ' count keeps its default of -1 so the first piece replaces the {""} seed.
                Split(text & subString, subString, arrString)
                Return arrString.GetUpperBound(0)
            Catch x As Exception
                Throw New Exception("Ошибка в CountstringInString (Подсчет количества вхождений подстроки в строке)" & vbCrLf & _
                    "данные в момент ошибки" & vbCrLf & _
                    "text(Строка, в которой происходит поиск) = " & text.ToString & vbCrLf & _
                    "subString(Подстрока, которая вхождения которой ищется в text) = " & subString.ToString & vbCrLf & _
                    vbCrLf & vbCrLf & _
                    FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Splitter that collects pieces into arrSplit through ByRef. The first call must
        ''' pass count = -1, so the first piece lands in slot 0 and overwrites a seed array such as
        ''' {""}. Callers read arrSplit, not the return value. Example: "a,,b" gives {"a","","b"},
        ''' and "a,b," gives {"a","b"}.
        ''' </summary>
        Public Shared Function Split( _
                                     ByVal input As String, _
                                     ByVal splitter As String, _
                                     ByRef arrSplit As String(), _
                                     Optional ByRef count As Integer = -1, _
                                     Optional ByVal trimString As String = "" _
                                     ) As String()
            Try
                ' When input has no splitter, this call adds input as one last trimmed piece
                ' unless it is empty. A trailing splitter therefore produces no empty final piece.
                If input.IndexOf(splitter) < 0 Then
                    If input.Length > 0 Then
                        count += 1
                        ' ReDim Preserve copies the whole array on every piece, and count is
                        ' shared by ByRef with the calling level, so the last piece appends after
                        ' the others.
                        ReDim Preserve arrSplit(count)
                        arrSplit(count) = Trim(input, trimString)
                    End If
                    ' This branch returns Nothing. It is also the branch the nested call takes, so
                    ' the return value is ignored there.
                    Return Nothing
                Else
                    Do
                        count += 1
                        ReDim Preserve arrSplit(count)
                        ' Consecutive splitters give a piece of "", which is kept, since trimming
                        ' is skipped for empty pieces.
                        arrSplit(count) = input.Substring(0, input.IndexOf(splitter))
                        If trimString <> "" AndAlso arrSplit(count) <> "" AndAlso arrSplit(count) IsNot Nothing Then
                            arrSplit(count) = Trim(arrSplit(count), trimString)
                        End If
                        ' Cutting input past each splitter lets the next IndexOf search from the
                        ' start of what remains.
                        input = input.Substring(input.IndexOf(splitter) + splitter.Length)
                    Loop While input.IndexOf(splitter) >= 0
                    ' Every splitter is taken by the loop, so the nested call only adds the last
                    ' piece, and the call depth stays at two however many pieces there are.
                    Split(input, splitter, arrSplit, count, trimString)
                    Return arrSplit
                End If
            Catch x As Exception
                Throw New Exception("Ошибка в Function Split" & vbCrLf & _
                          "Данные в момент возникновения ошибки" & vbCrLf & _
                          "input(Входная строка) = " & input.ToString & vbCrLf & _
                          "splitter(Подстрока по которой надо разделить input) = " & splitter.ToString & vbCrLf & _
                          "arrSplit(Vfnhbwf в которой накапливаются выделяемые подстроки) = " & arrSplit.ToString & vbCrLf & _
                          "count(Счетчик подстрок, во время первого вызова д.б. равен -1) = " & count.ToString & vbCrLf & _
                          vbCrLf & FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Removes trimString repeatedly from both ends: Trim("--a--", "-") gives "a" and
        ''' Trim("abab", "ab") gives "". Because input is ByRef, the caller's variable is trimmed
        ''' too, and the same text is returned.
        ''' </summary>
        Public Shared Function Trim(ByRef input As String, ByVal trimString As String) As String
            If input Is Nothing OrElse input = "" OrElse _
                trimString Is Nothing OrElse trimString = "" OrElse _
                input.Length < trimString.Length Then Return input
            Try
                ' When trimString is at neither end the method returns at once. This is one of the
                ' two points where the recursion stops; the other is the guard above for empty or
                ' short input.
                If input.IndexOf(trimString) <> 0 AndAlso _
                   input.IndexOf(trimString, input.Length - trimString.Length) <> input.Length - trimString.Length Then
                    Return input
                End If
                If input.IndexOf(trimString) = 0 Then input = input.Substring(trimString.Length)
                ' The length check matters after the front cut: "-" trimmed by "-" becomes "",
                ' which must not be searched from index -1.
                If input.Length >= trimString.Length AndAlso input.IndexOf(trimString, input.Length - trimString.Length) = input.Length - trimString.Length Then _
                                                                                                input = input.Substring(0, input.Length - trimString.Length)
                ' The recursive call trims the same variable by reference, so its result lands in
                ' input without using the return value. Depth grows with the number of copies
                ' removed.
                Trim(input, trimString)
                Return input
            Catch x As Exception
                Throw New Exception("Ошибка в Function Trim" & vbCrLf & _
                              "Данные в момент возникновения ошибки" & vbCrLf & _
                              "input(Входная строка) = " & input.ToString & vbCrLf & _
                              "trimString(Строка, которую надо отрезать) = " & trimString.ToString & vbCrLf & _
                              vbCrLf & FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Removes the characters &gt; &lt; &amp; / \ : | ? * and the double quote, then commas,
        ''' from fileName, so "a:b?c,d" becomes "abcd".
        ''' </summary>
        Public Shared Function SafeFileName(ByVal fileName As String) As String
            Try
                ' The character list is itself comma-separated, which is why the comma is removed
                ' by its own Replace after the loop.
                Dim arr As String() = (">,<,&,/,\,:,|,?,*,""").Split(","c)
                For i As Integer = 0 To arr.GetUpperBound(0)
                    fileName = fileName.Replace(arr(i), "")
                Next
                Return Replace(fileName, ",", "")
            Catch x As Exception
                Throw New Exception("SafeFileName - неправильные данные  - " & vbCrLf & _
                                    "Ваши данные в формате ИМЯ=ЗНАЧЕНИЕ или еще что-то" & vbCrLf & _
                                    "Точные данные об ошибке находятся ниже" & vbCrLf & _
                                    FixIt.ErrorDetails(x))
            End Try
        End Function

        ''' <summary>
        ''' Splits input with the class's Split, optionally trimming trimString from each piece,
        ''' then turns each Chr(31) inside a piece into Chr(10). Nothing or "" returns Nothing.
        ''' </summary>
        Public Shared Function StringToArray( _
                                                                       ByVal input As String, _
                                                                       Optional ByVal separator As String = vbCrLf, _
                                                                       Optional ByVal trimString As String = "" _
                                                                        ) As String()
            If input Is Nothing OrElse input = "" Then Return Nothing
            Try
                ' The default CRLF separator is reduced to CR, so pieces split on CR and a lone LF
                ' stays inside its piece.
                If separator = vbCrLf Then
                    input = input.Replace(vbCrLf, Chr(13))
                    separator = Chr(13)
                End If
                Dim arrInput As String() = {""}
                ' -1 is passed as a literal for the ByRef count, so it goes in as a temporary and
                ' the first piece replaces the seed slot.
                Split(input, separator, arrInput, (-1), trimString)
                Dim i As Integer
                For i = 0 To arrInput.Length - 1
                    ' Each Chr(31) becomes Chr(10) only after splitting, so a line feed can appear
                    ' inside a piece without acting as a separator.
                    arrInput(i) = arrInput(i).Replace(Chr(31), Chr(10))
                Next
                Return arrInput
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.StringToArray (Строку преобразую в массив)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "input(Строка для разделения) = " & input.ToString & vbCrLf & _
                            "separator(разделитель в строке) = " & separator.ToString & vbCrLf & _
                            "trimString(Строка , по котторой обрезать, каждый элемент) = " & trimString.ToString & vbCrLf & _
                            vbCrLf & FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Joins the elements with separator after each one, the last included, so {"a","b"} with
        ''' "," gives "a,b,". Nothing elements join as empty text.
        ''' </summary>
        Public Shared Function ArrayToString(ByVal input As String(), Optional ByVal separator As String = "") As String
            Dim line As String = ""
            Try
                For i As Short = 0 To input.GetUpperBound(0)
                    line &= input(i) & separator
                Next
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.ArrayToLine (Массив строк преобразую в строку.)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "input(Массив строк) = " & input.ToString & vbCrLf & _
                            "separator(Через какой разделитель соединять строки) = " & separator.ToString & vbCrLf & _
                            vbCrLf & vbCrLf & _
                            FixIt.ErrorDetails(x))
            End Try
            Return line
        End Function

        ''' <summary>
        ''' Builds a string with one character per byte. With wide True, ChrW takes the byte as a
        ''' Unicode code point from 0 to 255; otherwise Chr maps it through the current ANSI code
        ''' page.
        ''' </summary>
        Public Shared Function BytesToString( _
                                          ByVal bytes() As Byte, _
                                          Optional ByVal wide As Boolean = False _
                                          ) As String
            Dim s As New StringBuilder
            Try
                For i As Integer = 0 To bytes.GetUpperBound(0)
                    If wide Then
                        s = s.Append(ChrW(bytes(i)))
                    Else
                        s = s.Append(Chr(bytes(i)))
                    End If
                Next
                Return s.ToString()
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.BytesToString (Массив байт преобразую в строку)" & vbCrLf & _
                "данные в момент ошибки" & vbCrLf & _
                "bytes()( Массив байт )  " & _
                vbCrLf & vbCrLf & _
                FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Like BytesToString without wide, but with isFilter True it drops bytes below 32, the
        ''' control codes such as tab and line breaks, so {72, 10, 105} gives "Hi". Nothing returns
        ''' "".
        ''' </summary>
        Public Shared Function BytesToString1(ByVal bytes() As Byte, Optional ByVal isFilter As Boolean = False) As String
            If bytes Is Nothing Then Return ""
            Dim ret As String = ""
            Try
                For i As Integer = LBound(bytes) To UBound(bytes)
                    Select Case isFilter
                        Case True
                            If bytes(i) >= 32 Then ret &= Chr(bytes(i))
                        Case Else
                            ret &= Chr(bytes(i))
                    End Select

                Next
                Return ret
            Catch x As Exception
                ' The method name is read by reflection and joined with text from Errors and
                ' Stringss to build the message.
                Dim meth As String = System.Reflection.MethodInfo.GetCurrentMethod.Name  ' Reflection
                Throw New Exception("bytes(Массив байт) = " & bytes.ToString + vbCrLf + _
                                                    Errors.BytesToString1_1 + Stringss.ErrorIn + meth + " " + Stringss.TTBytesToString1 + vbCrLf + _
                                                     Stringss.ErrorDetails + _
                                                    "bytes(Массив байт) = " & bytes.ToString + vbCrLf + _
                                                    FixIt.ErrorDetails(x))
            End Try
        End Function

        ''' <summary>
        ''' Transliterates Cyrillic to Latin with one Replace per letter, capitals first and then
        ''' lower case. Some letters become two Latin letters, and the hard and soft signs are
        ''' removed, so "Щука" gives "SHuka". It also drops colons, turns "&amp;" into "and" and "#"
        ''' into "N", and changes backslashes to spaces unless isSlash is True.
        ''' </summary>
        Public Shared Function RusToLat(ByVal rusString As String, Optional ByVal isSlash As Boolean = False) As String
            Try
                ' The Visual Basic Replace uses a binary compare by default, so each call matches
                ' only the exact case given, which is why both cases are listed.
                rusString = Replace(rusString, "А", "A")
                rusString = Replace(rusString, "Б", "B")
                rusString = Replace(rusString, "В", "V")
                rusString = Replace(rusString, "Г", "G")
                rusString = Replace(rusString, "Д", "D")
                rusString = Replace(rusString, "Е", "E")
                rusString = Replace(rusString, "Ё", "E")
                rusString = Replace(rusString, "Ж", "J")
                rusString = Replace(rusString, "З", "Z")
                rusString = Replace(rusString, "И", "I")
                rusString = Replace(rusString, "Й", "I")
                rusString = Replace(rusString, "К", "K")
                rusString = Replace(rusString, "Л", "L")
                rusString = Replace(rusString, "М", "M")
                rusString = Replace(rusString, "Н", "N")
                rusString = Replace(rusString, "О", "O")
                rusString = Replace(rusString, "П", "P")
                rusString = Replace(rusString, "Р", "R")
                rusString = Replace(rusString, "С", "S")
                rusString = Replace(rusString, "Т", "T")
                rusString = Replace(rusString, "У", "U")
                rusString = Replace(rusString, "Ф", "F")
                rusString = Replace(rusString, "Х", "H")
                rusString = Replace(rusString, "Ц", "TC")
                rusString = Replace(rusString, "Ч", "CH")
                rusString = Replace(rusString, "Ш", "SH")
                rusString = Replace(rusString, "Щ", "SH")
                rusString = Replace(rusString, "Ъ", "")
                rusString = Replace(rusString, "Ы", "Y")
                rusString = Replace(rusString, "Ь", "")
                rusString = Replace(rusString, "Э", "E")
                rusString = Replace(rusString, "Ю", "U")
                rusString = Replace(rusString, "Я", "AI")

                rusString = Replace(rusString, "а", "a")
                rusString = Replace(rusString, "б", "b")
                rusString = Replace(rusString, "в", "v")
                rusString = Replace(rusString, "г", "g")
                rusString = Replace(rusString, "д", "d")
                rusString = Replace(rusString, "е", "e")
                rusString = Replace(rusString, "ё", "e")
                rusString = Replace(rusString, "ж", "j")
                rusString = Replace(rusString, "з", "z")
                rusString = Replace(rusString, "и", "i")
                rusString = Replace(rusString, "й", "i")
                rusString = Replace(rusString, "к", "k")
                rusString = Replace(rusString, "л", "l")
                rusString = Replace(rusString, "м", "m")
                rusString = Replace(rusString, "н", "n")
                rusString = Replace(rusString, "о", "o")
                rusString = Replace(rusString, "п", "p")
                rusString = Replace(rusString, "р", "r")
                rusString = Replace(rusString, "с", "s")
                rusString = Replace(rusString, "т", "t")
                rusString = Replace(rusString, "у", "u")
                rusString = Replace(rusString, "ф", "f")
                rusString = Replace(rusString, "х", "h")
                rusString = Replace(rusString, "ц", "tc")
                rusString = Replace(rusString, "ч", "ch")
                rusString = Replace(rusString, "ш", "sh")
                rusString = Replace(rusString, "щ", "sh")
                rusString = Replace(rusString, "ъ", "")
                rusString = Replace(rusString, "ы", "y")
                rusString = Replace(rusString, "ь", "")
                rusString = Replace(rusString, "э", "e")
                rusString = Replace(rusString, "ю", "u")
                rusString = Replace(rusString, "я", "ai")

                rusString = Replace(rusString, ":", "")
                ' These steps run after the letters, so the "and" and "N" they insert are never
                ' transliterated themselves.
                rusString = Replace(rusString, "&", "and")
                rusString = Replace(rusString, "#", "N")

                If isSlash = False Then
                    ' With isSlash False, a path separator becomes a space, so "dir\file" gives
                    ' "dir file".
                    rusString = Replace(rusString, "\", " ")
                End If

                Return rusString
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.RusToLat (замена в буфере русских символов на латнские типа Колбаса = Kolbasa)" & vbCrLf & _
                                "данные в момент ошибки" & vbCrLf & _
                                "rusString( на входе получаю буфер из русских слов ) = " & rusString.ToString & vbCrLf & _
                                vbCrLf & vbCrLf & _
                                FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Gives the same outputs as RusToLat, rule for rule and in the same order, for a second
        ''' set of source characters. The colon, ampersand, hash and backslash steps are the same.
        ''' </summary>
        Public Shared Function RusToLat2(ByVal rusString As String, Optional ByVal isSlash As Boolean = False) As String
            Try
                rusString = Replace(rusString, "À", "A")
                rusString = Replace(rusString, "Á", "B")
                rusString = Replace(rusString, "Â", "V")
                rusString = Replace(rusString, "Ã", "G")
                rusString = Replace(rusString, "Ä", "D")
                rusString = Replace(rusString, "Å", "E")
                rusString = Replace(rusString, "¨", "E")
                rusString = Replace(rusString, "Æ", "J")
                rusString = Replace(rusString, "Ç", "Z")
                rusString = Replace(rusString, "È", "I")
                rusString = Replace(rusString, "É", "I")
                rusString = Replace(rusString, "Ê", "K")
                rusString = Replace(rusString, "Ë", "L")
                rusString = Replace(rusString, "Ì", "M")
                rusString = Replace(rusString, "Í", "N")
                rusString = Replace(rusString, "Î", "O")
                rusString = Replace(rusString, "Ï", "P")
                rusString = Replace(rusString, "Ð", "R")
                rusString = Replace(rusString, "Ñ", "S")
                rusString = Replace(rusString, "Ò", "T")
                rusString = Replace(rusString, "Ó", "U")
                rusString = Replace(rusString, "Ô", "F")
                rusString = Replace(rusString, "Õ", "H")
                rusString = Replace(rusString, "Ö", "TC")
                rusString = Replace(rusString, "×", "CH")
                rusString = Replace(rusString, "Ø", "SH")
                rusString = Replace(rusString, "Ù", "SH")
                rusString = Replace(rusString, "Ú", "")
                rusString = Replace(rusString, "Û", "Y")
                rusString = Replace(rusString, "Ü", "")
                rusString = Replace(rusString, "Ý", "E")
                rusString = Replace(rusString, "Þ", "U")
                rusString = Replace(rusString, "ß", "AI")

                rusString = Replace(rusString, "à", "a")
                rusString = Replace(rusString, "á", "b")
                rusString = Replace(rusString, "â", "v")
                rusString = Replace(rusString, "ã", "g")
                rusString = Replace(rusString, "ä", "d")
                rusString = Replace(rusString, "å", "e")
                rusString = Replace(rusString, "¸", "e")
                rusString = Replace(rusString, "æ", "j")
                rusString = Replace(rusString, "ç", "z")
                rusString = Replace(rusString, "è", "i")
                rusString = Replace(rusString, "é", "i")
                rusString = Replace(rusString, "ê", "k")
                rusString = Replace(rusString, "ë", "l")
                rusString = Replace(rusString, "ì", "m")
                rusString = Replace(rusString, "í", "n")
                rusString = Replace(rusString, "î", "o")
                rusString = Replace(rusString, "ï", "p")
                rusString = Replace(rusString, "ð", "r")
                rusString = Replace(rusString, "ñ", "s")
                rusString = Replace(rusString, "ò", "t")
                rusString = Replace(rusString, "ó", "u")
                rusString = Replace(rusString, "ô", "f")
                rusString = Replace(rusString, "õ", "h")
                rusString = Replace(rusString, "ö", "tc")
                rusString = Replace(rusString, "÷", "ch")
                rusString = Replace(rusString, "ø", "sh")
                rusString = Replace(rusString, "ù", "sh")
                rusString = Replace(rusString, "ú", "")
                rusString = Replace(rusString, "û", "y")
                rusString = Replace(rusString, "ü", "")
                rusString = Replace(rusString, "ý", "e")
                rusString = Replace(rusString, "þ", "u")
                rusString = Replace(rusString, "ÿ", "ai")

                rusString = Replace(rusString, ":", "")
                rusString = Replace(rusString, "&", "and")
                rusString = Replace(rusString, "#", "N")

                If isSlash = False Then
                    rusString = Replace(rusString, "\", " ")
                End If

                Return rusString
            Catch x As Exception
                Throw New Exception("Ошибка в Strings.RusToLat (замена в буфере русских символов на латнские типа Колбаса = Kolbasa)" & vbCrLf & _
                                "данные в момент ошибки" & vbCrLf & _
                                "rusString( на входе получаю буфер из русских слов ) = " & rusString.ToString & vbCrLf & _
                                vbCrLf & vbCrLf & _
                                FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Shifts character codes between two ranges. With isToFrom True, codes 192 to 255 drop by
        ''' 16 into 176 to 239; with False, codes 176 to 239 rise by 16, so 200 goes to 184 and
        ''' back. Other characters pass through, and Nothing or "" returns "".
        ''' </summary>
        Public Shared Function Convert1251To8859(ByVal input As String, Optional ByVal isToFrom As Boolean = True) As String
            If input Is Nothing OrElse input = "" Then Return ""
            Try
                ' A char array lets each character be replaced in place before the string is
                ' rebuilt.
                Dim charArray As Char() = input.ToCharArray
                input = ""
                Dim i As Integer
                If isToFrom Then
                    For i = 0 To charArray.Length - 1
                        ' Asc and Chr go through the current ANSI code page, so the shift applies
                        ' to code page values, not Unicode code points.
                        If Asc(charArray(i)) >= 192 AndAlso Asc(charArray(i)) <= 255 Then _
                                       charArray(i) = Chr(Asc(charArray(i)) - 16)
                    Next
                Else
                    For i = 0 To charArray.Length - 1
                        If Asc(charArray(i)) >= 176 AndAlso Asc(charArray(i)) <= 239 Then _
                                       charArray(i) = Chr(Asc(charArray(i)) + 16)
                    Next
                End If
                ' The result is rebuilt by appending one character at a time to input, which was
                ' cleared above.
                For i = 0 To charArray.Length - 1
                    input &= charArray(i)
                Next
                Return input
            Catch x As Exception
                Dim meth As String = System.Reflection.MethodInfo.GetCurrentMethod.Name  ' Reflection
                Throw New Exception(Stringss.ErrorIn + meth + " " + Stringss.TTConvert1251To8859 + vbCrLf + _
                                                     Stringss.ErrorDetails + _
                                                    "input( Входная строка ) = " & input.ToString + vbCrLf + _
                                                    "isToFrom(При True из 1251 в 8859 ) = " & isToFrom.ToString + vbCrLf + _
                                                    FixIt.ErrorDetails(x))
            End Try
        End Function
        ''' <summary>
        ''' Formats a non-negative number as upper-case hexadecimal with an even digit count: 0
        ''' gives "00", 10 gives "0A" and 255 gives "FF".
        ''' </summary>
        Public Shared Function DecToHex(ByVal ndecimal As Double) As String
            Dim str As String = ""
            Dim ltemp As Double
            Dim lnumber As Double

            Try
                ' Exit Try jumps to the Return after the block with "00", which is already even.
                If ndecimal = 0 Then
                    str = "00"
                    Exit Try
                End If

                ' Below 2^31 the built-in Hex does the work. Larger values go through the digit
                ' loop, which works in Double and stays exact only while the value fits Double's
                ' 53-bit mantissa.
                If ndecimal < 2 ^ 31 Then
                    str = Hex(ndecimal)
                Else
                    lnumber = ndecimal
                    Do
                        ' Each pass takes the remainder modulo 16 as the next digit from the
                        ' right, then divides by 16, so 2^32 yields eight zeros and then a 1,
                        ' giving "100000000".
                        ltemp = CDbl(CDec(lnumber - 16 * Int(lnumber / 16)))
                        str = Mid$("0123456789ABCDEF", ltemp + 1, 1) + str
                        lnumber = CDbl(CDec(Int(lnumber / 16)))
                    Loop While lnumber > 0
                End If

                ' Len Mod 2 is nonzero for odd lengths, which counts as True, so one leading zero
                ' is added: "100000000" becomes "0100000000".
                If Len(str) Mod 2 Then str = "0" + str

            Catch x As Exception
                Throw New Exception("Ошибка в Strings.DecToHex (Преобразование десятичного значения в шестнадцетеричное)" & vbCrLf & _
                    "данные в момент ошибки" & vbCrLf & _
                    "ndecimal( Десятичное число ) = " & ndecimal.ToString & vbCrLf & _
                    FixIt.ErrorDetails(x))
            End Try
            Return str
        End Function
        ''' <summary>
        ''' Appends arr2 to a copy of arr1 and returns it. If either is Nothing or empty, the other
        ''' is returned as is, which may itself be Nothing.
        ''' </summary>
        Public Shared Function AddArray(ByVal arr1 As String(), ByVal arr2 As String()) As String()
            If arr1 Is Nothing OrElse arr1.Length = 0 Then Return arr2
            If arr2 Is Nothing OrElse arr2.Length = 0 Then Return arr1
            Try
                Dim lastIndex As Integer = arr1.Length - 1
                ' ReDim Preserve allocates a larger array and rebinds the local arr1, so the
                ' caller's arr1 keeps its old length. {"a"} plus {"b","c"} returns {"a","b","c"}.
                ReDim Preserve arr1(lastIndex + arr2.Length)
                ' i runs from 1 so arr2(0) lands at lastIndex + 1, right after arr1's last
                ' element.
                For i As Integer = 1 To arr2.Length
                    arr1(lastIndex + i) = arr2(i - 1)
                Next
                Return arr1
            Catch x As Exception
                Dim meth As String = System.Reflection.MethodInfo.GetCurrentMethod.Name  ' Reflection
                Throw New Exception(Stringss.ErrorIn + meth + " " + Stringss.TTAddArray + vbCrLf + _
                                                     Stringss.ErrorDetails + _
                                                     "arr1()( Массив строк ) " + vbCrLf + _
                                                     "arr2()( Массив строк ) = " + _
                                                    FixIt.ErrorDetails(x))

            End Try
        End Function
        ''' <summary>
        ''' Reads a version number from a file's &lt;Program_Version&gt; element. The text between
        ''' the tags loses its dots and is converted to Integer, so "1.2.3" gives 123. A Nothing
        ''' path or a missing file gives 0.
        ''' </summary>
        Public Shared Function GetVersionFromPAD(ByVal padFile As String) As Integer
            If padFile Is Nothing Then Return 0
            Try
                If Not System.IO.File.Exists(padFile) Then Return 0
                ' The whole file is read as UTF-8 into FindReplace before matching.
                Dim fr As New RegexExp.FindReplace(FilesAndDir.FileToString(padFile, System.Text.Encoding.UTF8))
                ' The lazy ".*?>" ends at the first ">" after the opening tag, which for a plain
                ' value is the end of "</Program_Version>". The remaining text is converted to
                ' Integer on return, so non-digit text makes the conversion throw into the Catch.
                Return fr.GetOneMatch("<Program_Version>.*?>", False, FindReplace.regexExpOptions.CMSWC).Replace("<Program_Version>", "").Replace("</Program_Version>", "").Replace(".", "")
            Catch x As Exception
                Dim meth As String = System.Reflection.MethodInfo.GetCurrentMethod.Name  ' Reflection
                Throw New Exception(Stringss.ErrorIn + meth + " " + Stringss.TTGetVersionFromPAD + vbCrLf + _
                                                     Stringss.ErrorDetails + _
                                                     "padFile( Portable Application Description полный путь файла ) = " & padFile.ToString + vbCrLf + _
                                                    FixIt.ErrorDetails(x))

            End Try
        End Function

        ''' <summary>
        ''' Key and value holder that HashTableToArrayList fills when isValuePresent is True. As a
        ''' structure, it is copied on assignment and when added to an ArrayList.
        ''' </summary>
        Public Structure arrayListPair
            Dim key As String
            Dim value As String
        End Structure
    End Class
End Namespace
