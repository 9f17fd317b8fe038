' Helpers that turn text into XML or HTML fragments and back. WriteElement builds indented tags
' and sends element text through CleanXmlString, StringToHtml adds quote escaping on top of that,
' and StripTags drops anything between angle brackets. GetRefFromHtml runs the HtmlReference
' pattern and a fixed span pattern through RegexExp.FindReplace, merges the captured groups,
' strips leftover quotes and attribute words from each, then blanks entries that do not fit the
' HrefType filter. The remaining functions turn Cyrillic letters written as HTML entities, percent
' escapes, RTF unicode escapes or character pairs into plain letters, using long chains of literal
' replacements. No member keeps state between calls.
Imports System.Text.RegularExpressions
Imports SysaLix.Common.Helper
Imports SysaLix.Common.RegexExp

Namespace Text
    ''' <summary>
    ''' All helpers are Shared except RusUri2Rus, which is an instance method, so it needs an
    ''' HtmlHelper object before it can be called.
    ''' </summary>
    Public Class HtmlHelper

        ''' <summary>
        ''' GetRefFromHtml reads this pattern's capture groups by number. Group 1 is the url inside
        ''' background-image:url('...'), group 3 is the value after src= or background=, and group 6
        ''' is the value after href=. Groups 3 and 6 are lazy and stop at the first of their
        ''' terminators. The terminator stays inside the capture: a quote plus whitespace, '&gt;', a
        ''' following height=, width= or style=, or for href a '#' or a whole quoted string. That is
        ''' why GetRefFromHtml later strips those words, quotes and '&gt;'. A regex passed in place
        ''' of this one must keep the same group numbering.
        ''' </summary>
        Public Const HtmlReference As String = "background-image:\surl\('(.*?)'\)|" & _
                                                       "\s(src|background)\s*=\s*(.*?(\n|""\s|'\s|>|\sheight=|\swidth=|\sstyle=|sborder=))|" & _
                                                        "\s(href)\s*=\s*(.*?(\#|"".*?""|""\s|'\s|>|\sh|\sw))"

        ''' <summary>
        ''' Returns a line break, indent tabs and an opening tag only, so the caller has to write
        ''' the matching closing tag. vbCrLf is two characters long, so padding it with tabs to
        ''' indent + 2 adds exactly indent tabs. For example, indent 3 gives CR LF and three tabs
        ''' before &lt;name&gt;. An indent of -1 or -2 adds no tabs, and anything lower makes
        ''' PadRight throw because the total width becomes negative.
        ''' </summary>
        Public Shared Function WriteElement(ByVal element As String, ByVal indent As Integer) As String
            Dim cb As Integer

            ' This is only the StringBuilder's starting capacity, and the builder grows as needed;
            ' the 20 spare characters cover the brackets, line break and a few tabs. element must
            ' not be Nothing, because Trim is called on it here.
            cb = element.Trim.Length + 20  ' Includes indent
            Dim sb As New System.Text.StringBuilder(cb)

            sb.Append(vbCrLf.PadRight(indent + 2, Chr(9)))
            sb.Append("<").Append(element).Append(">")
            WriteElement = sb.ToString

        End Function

        ''' <summary>
        ''' Writes a complete element on its own indented line, using the same indent rule as the
        ''' other overload. Only the value is escaped through CleanXmlString; the element name is
        ''' written as given, so it must already be a valid tag name. For example, element name,
        ''' value a&lt;b and indent 1 give CR LF, one tab, then &lt;name&gt;a&amp;lt;b&lt;/name&gt;.
        ''' </summary>
        Public Shared Function WriteElement(ByVal element As String, ByVal elementValue As String, ByVal indent As Integer) As String
            Dim cb As Integer
            ' This is a capacity estimate only. Both element and elementValue must be non-Nothing
            ' because Trim is called on each, although the untrimmed strings are the ones written.
            cb = element.Trim.Length + elementValue.Trim.Length + 20 ' Includes indent

            Dim sb As New System.Text.StringBuilder(cb)

            sb.Append(vbCrLf.PadRight(indent + 2, Chr(9)))
            sb.Append("<").Append(element).Append(">")
            sb.Append(CleanXmlString(elementValue))
            sb.Append("</").Append(element).Append(">")
            WriteElement = sb.ToString
        End Function

        ''' <summary>
        ''' WriteElement uses this for element values, and StringToHtml uses it as its first stage.
        ''' </summary>
        Public Shared Function CleanXmlString(ByVal buffer As String) As String

            ' The "&" has to be replaced first, otherwise the "&" of each "&lt;" and "&gt;" just
            ' produced would turn into "&amp;lt;". Example: "a<b & c" gives "a&lt;b &amp; c".
            ' Quotes are left alone, so the result fits element text but not attribute values.
            Return Replace(Replace(Replace(buffer, "&", "&amp;"), "<", "&lt;"), ">", "&gt;")

        End Function

        ''' <summary>
        ''' All five markup characters are escaped here, so unlike CleanXmlString alone the result
        ''' also fits a quoted attribute value in either quote style.
        ''' </summary>
        Public Shared Function StringToHtml(ByVal buffer As String) As String
            ' Quotes are replaced after CleanXmlString so the ampersands of &quot; and &apos; are
            ' not escaped a second time. Example: it's becomes it&apos;s.
            Return CleanXmlString(buffer).Replace("""", "&quot;").Replace("'", "&apos;")
        End Function

        ''' <summary>
        ''' Rewrites each listed named entity to the Cyrillic letter paired with it, taking the
        ''' entities in their usual Latin-1 order: &amp;Agrave; becomes А, &amp;Aacute; becomes Б,
        ''' and so on. &amp;times; and &amp;divide; fill the Ч and ч slots, while &amp;szlig; and
        ''' &amp;yuml; give Я and я. Unlisted entities and plain text pass through unchanged. Every
        ''' replacement yields one letter with no ampersand, so no step can create a match for a
        ''' later one.
        ''' </summary>
        Public Shared Function RestoreRussianAgraveToA(html As String) As String
            Try
                ' Capital letters come from the entity names with an initial capital; the
                ' lowercase names are handled in a separate block further down.
                html = Replace(html, "&Agrave;", "А")
                html = Replace(html, "&Aacute;", "Б")
                html = Replace(html, "&Acirc;", "В")
                html = Replace(html, "&Atilde;", "Г")
                html = Replace(html, "&Auml;", "Д")
                html = Replace(html, "&Aring;", "Е")
                html = Replace(html, "&AElig;", "Ж")
                html = Replace(html, "&Ccedil;", "З")
                html = Replace(html, "&Egrave;", "И")
                html = Replace(html, "&Eacute;", "Й")
                html = Replace(html, "&Ecirc;", "К")
                html = Replace(html, "&Euml;", "Л")
                html = Replace(html, "&Igrave;", "М")
                html = Replace(html, "&Iacute;", "Н")
                html = Replace(html, "&Icirc;", "О")
                html = Replace(html, "&Iuml;", "П")
                html = Replace(html, "&ETH;", "Р")
                html = Replace(html, "&Ntilde;", "С")
                html = Replace(html, "&Ograve;", "Т")
                html = Replace(html, "&Oacute;", "У")
                html = Replace(html, "&Ocirc;", "Ф")
                html = Replace(html, "&Otilde;", "Х")
                html = Replace(html, "&Ouml;", "Ц")
                html = Replace(html, "&times;", "Ч")
                html = Replace(html, "&Oslash;", "Ш")
                html = Replace(html, "&Ugrave;", "Щ")
                html = Replace(html, "&Uacute;", "Ъ")
                html = Replace(html, "&Ucirc;", "Ы")
                html = Replace(html, "&Uuml;", "Ь")
                html = Replace(html, "&Yacute;", "Э")
                html = Replace(html, "&THORN;", "Ю")
                html = Replace(html, "&szlig;", "Я")


                ' This block handles small letters with the same sequence of entity names in
                ' lowercase. The exception is the last slot, where &yuml; takes the place that
                ' &szlig; has in the capital block.
                html = Replace(html, "&agrave;", "а")
                html = Replace(html, "&aacute;", "б")
                html = Replace(html, "&acirc;", "в")
                html = Replace(html, "&atilde;", "г")
                html = Replace(html, "&auml;", "д")
                html = Replace(html, "&aring;", "е")
                html = Replace(html, "&aelig;", "ж")
                html = Replace(html, "&ccedil;", "з")
                html = Replace(html, "&egrave;", "и")
                html = Replace(html, "&eacute;", "й")
                html = Replace(html, "&ecirc;", "к")
                html = Replace(html, "&euml;", "л")
                html = Replace(html, "&igrave;", "м")
                html = Replace(html, "&iacute;", "н")
                html = Replace(html, "&icirc;", "о")
                html = Replace(html, "&iuml;", "п")
                html = Replace(html, "&eth;", "р")
                html = Replace(html, "&ntilde;", "с")
                html = Replace(html, "&ograve;", "т")
                html = Replace(html, "&oacute;", "у")
                html = Replace(html, "&ocirc;", "ф")
                html = Replace(html, "&otilde;", "х")
                html = Replace(html, "&ouml;", "ц")
                html = Replace(html, "&divide;", "ч")
                html = Replace(html, "&oslash;", "ш")
                html = Replace(html, "&ugrave;", "щ")
                html = Replace(html, "&uacute;", "ъ")
                html = Replace(html, "&ucirc;", "ы")
                html = Replace(html, "&uuml;", "ь")
                html = Replace(html, "&yacute;", "э")
                html = Replace(html, "&thorn;", "ю")
                html = Replace(html, "&yuml;", "я")
                Return html
            Catch ex As Exception
                ' The message carries the string as it stood when the failure happened, which may
                ' already be partly converted. It is followed by whatever
                ' Logger.FixIt.ErrorDetails reports about the original exception.
                Throw New Exception("Ошибка в RestoreRussianAgraveToA (Заменяем символы типа &Agrave; на А)" & vbCrLf &
                    "данные в момент ошибки" & vbCrLf &
                    "html(строка с символами типа &Agrave;) = " & html.ToString & vbCrLf & vbCrLf & vbCrLf &
                    Logger.FixIt.ErrorDetails(ex))

            End Try

        End Function

        ''' <summary>
        ''' The pattern removes every run from a '&lt;' to the next '&gt;' without decoding
        ''' entities, and a '&lt;' with no later '&gt;' is left in place. For example,
        ''' &lt;b&gt;Hi&lt;/b&gt; there becomes Hi there.
        ''' </summary>
        Public Shared Function StripTags(ByVal HTML As String) As String
            ' Removes tags from passed HTML 
            Return Regex.Replace(HTML, "<[^>]*>", "")
        End Function

        ''' <summary>
        ''' Возращает массив слинками из html - страницы
        ''' </summary>
        ''' <param name="html"></param>
        ''' <param name="typeRef"></param>
        ''' <param name="regex"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetRefFromHtml(ByVal html As String, ByVal typeRef As HrefType, Optional ByVal regex As String = _
            HtmlReference) As String()
            Dim i As Int16
            Dim matches As Match
            ' groups collects every candidate link. The other arrays each hold the captures of one
            ' group number before they are appended to groups.
            Dim groups As String(), spanImages As String(), srcValues As String(), backgroundUrls As String()
            Try

                ' FindReplace wraps the page text, and both GetMatchObject calls below search that
                ' same html.
                Dim htmlFinder As RegexExp.FindReplace = New RegexExp.FindReplace(html)
                ' The first pass uses the supplied pattern, HtmlReference by default. The group
                ' numbers read next assume that pattern's layout.
                matches = _
                    htmlFinder.GetMatchObject(regex, True, SysaLix.Common.RegexExp.FindReplace.regexExpOptions.CMSWC)
                ' Groups 6, 3 and 1 of the pattern are gathered here; see HtmlReference for
                ' what each number holds.
                groups = htmlFinder.GetGroupsByNumber(matches, 6)

                srcValues = htmlFinder.GetGroupsByNumber(matches, 3)

                ' Appending after each read sets the final order: href values, then src/background
                ' values, then background-image urls, then span image paths. The loop below keeps
                ' that order and only blanks entries, so positions never shift.
                groups = Helper.Strings.AddArray(groups, srcValues)


                backgroundUrls = htmlFinder.GetGroupsByNumber(matches, 1)
                groups = Helper.Strings.AddArray(groups, backgroundUrls)

                ' The second pass uses a fixed pattern for text between span tags that ends in
                ' files/image, one to five word characters, a dot and a three- or four-character
                ' extension, such as files/image12.png. Group 1 runs from just after <span>
                ' through the extension. Span tags are removed from every entry at the start of
                ' the loop below.
                matches = _
                    htmlFinder.GetMatchObject("<span>(.*?files/image\w{1,5}\.\w{3,4}).*</span>", _
                                               False, SysaLix.Common.RegexExp.FindReplace.regexExpOptions.WC)
                spanImages = htmlFinder.GetGroupsByNumber(matches, 1)
                groups = Helper.Strings.AddArray(groups, spanImages)

                ' Each entry is cleaned of leftovers that the patterns capture along with the
                ' value, then checked against typeRef. Entries gathered from the span pattern go
                ' through the same cleaning and filter.
                For i = 0 To groups.Length - 1
                    'пробуем самый первый вариант 
                    'потом остальные
                    groups(i) = groups(i).Replace("<span>", "").Replace("</span>", "")
                    ' These attribute words are removed wherever they occur in the entry, not only
                    ' at the end where the pattern left them as terminators.
                    groups(i) = _
                        groups(i).Replace("style=", "").Replace("width=", "").Replace("height=", "").Replace( _
                                                                                                             "border" & _
                                                                                                             "=", "")

                    ' Trim with one character removes only leading and trailing runs of that
                    ' character. Single quotes are therefore trimmed here and again after the
                    ' spaces and '>' around them are gone.
                    groups(i) = groups(i).Trim(Chr(39))

                    groups(i) = groups(i).Trim(Chr(39))

                    groups(i) = groups(i).Trim(Chr(10)).Trim(Chr(0)) 'trim начало и конец
                    ' Order matters because each Trim only reaches characters already at an end.
                    ' For src="a.png" width=10, the capture is the value with both double quotes
                    ' and the space after them. Trimming spaces first and then double quotes
                    ' leaves a.png.
                    groups(i) = _
                        groups(i).Trim(Chr(32)).Trim(Chr(62)).Trim(Chr(34)).Trim(Chr(39))

                    ' For every type except InternalBookMark, '#' is trimmed from both ends. For
                    ' example, href="#top" is captured through the quoted-string terminator and
                    ' ends up as top for HrefType.All. InternalBookMark keeps the '#' because its
                    ' filter below needs it at position 0.
                    If typeRef <> HrefType.InternalBookMark Then
                        groups(i) = _
                            groups(i).Trim(Chr(35)).Trim(Chr(39)).Trim(Chr(34))
                    Else
                        groups(i) = _
                                              groups(i).Trim(Chr(39)).Trim(Chr(34))
                    End If

                    ' A last pass removes line feeds and carriage returns that the quote and '#'
                    ' trims left at the ends.
                    groups(i) = groups(i).Trim(Chr(10)).Trim(Chr(13))

                    ' Entries that fail the filter are set to an empty string rather than removed,
                    ' so the returned array can hold blanks that callers must skip. HrefType.All
                    ' matches no case here and keeps every cleaned entry.
                    Select Case typeRef
                        Case HrefType.External
                            ' A scheme anywhere in the entry counts, not only at its start. The
                            ' comparison is case-sensitive against the lowercase forms listed.
                            If groups(i).IndexOf("http://") <> -1 OrElse groups(i).IndexOf("https://") <> -1 OrElse groups(i).IndexOf("ftp://") <> -1 Then

                            Else
                                groups(i) = ""
                            End If

                        Case HrefType.Internal
                            ' Internal is the reverse of External: any entry containing one of the
                            ' three schemes is blanked. Relative paths, '#'-trimmed bookmarks and
                            ' empty entries pass.
                            If groups(i).IndexOf("http://") >= 0 OrElse groups(i).IndexOf("https://") >= 0 OrElse groups(i).IndexOf("ftp://") >= 0 Then
                                groups(i) = ""
                            End If
                        Case HrefType.InternalBookMark

                            ' Only entries whose first character is '#' are kept. An empty entry
                            ' gives -1 and stays blank.
                            If groups(i).IndexOf("#") <> 0 Then
                                groups(i) = ""
                            End If
                    End Select
                Next

                Return groups
            Catch ex As Exception
                ' Any failure is rethrown as a general Exception. Its message embeds the whole
                ' page text, the pattern and the filter, so it can grow very large for big pages.
                Throw New Exception("Error in HtmlHelper.GetRefFromHtml" & vbCrLf & _
                                    "details : " & vbCrLf & _
                                    "html = " & html.ToString & vbCrLf & _
                                    "regex = " & regex.ToString & vbCrLf & _
                                    "typeRef = " & typeRef.ToString & vbCrLf & _
                                    Logger.FixIt.ErrorDetails(ex))
            Finally
                ' This runs on both success and failure, and only clears the local reference.
                matches = Nothing
            End Try
        End Function

        'rus символы типа %D0%92 в русские символы
        Public Shared Function RusUriToRus(rusString As String) As String
            ' Nothing and empty input both return an empty string, never Nothing.
            If String.IsNullOrEmpty(rusString) Then Return ""
            Try

                ' Each line turns one pair of percent escapes, written with uppercase hex digits,
                ' into the Cyrillic letter shown; escapes in any other form are left as they are.
                ' No output contains '%', so a replacement cannot create a match for a later line,
                ' and the order of lines does not change the result. For example,
                ' %D0%9F%D1%80%D0%B8 becomes При.
                rusString = Replace(rusString, "%D0%90", "А")
                rusString = Replace(rusString, "%D0%91", "Б")
                rusString = Replace(rusString, "%D0%92", "В")
                rusString = Replace(rusString, "%D0%93", "Г")
                rusString = Replace(rusString, "%D0%94", "Д")
                rusString = Replace(rusString, "%D0%95", "Е")
                rusString = Replace(rusString, "%D0%96", "Ж")
                rusString = Replace(rusString, "%D0%97", "З")
                rusString = Replace(rusString, "%D0%98", "И")
                rusString = Replace(rusString, "%D0%99", "Й")
                rusString = Replace(rusString, "%D0%9A", "К")
                rusString = Replace(rusString, "%D0%9B", "Л")
                rusString = Replace(rusString, "%D0%9C", "М")
                rusString = Replace(rusString, "%D0%9D", "Н")
                rusString = Replace(rusString, "%D0%9E", "О")
                rusString = Replace(rusString, "%D0%9F", "П")
                rusString = Replace(rusString, "%D0%A0", "Р")
                rusString = Replace(rusString, "%D0%A1", "С")
                rusString = Replace(rusString, "%D0%A2", "Т")
                rusString = Replace(rusString, "%D0%A3", "У")
                rusString = Replace(rusString, "%D0%A4", "Ф")
                rusString = Replace(rusString, "%D0%A5", "Х")
                rusString = Replace(rusString, "%D0%A6", "Ц")
                rusString = Replace(rusString, "%D0%A7", "Ч")
                rusString = Replace(rusString, "%D0%A8", "Ш")
                rusString = Replace(rusString, "%D0%A9", "Щ")
                rusString = Replace(rusString, "%D0%AA", "Ъ")
                rusString = Replace(rusString, "%D0%AB", "Ы")
                rusString = Replace(rusString, "%D0%AC", "Ь")
                rusString = Replace(rusString, "%D0%AD", "Э")
                rusString = Replace(rusString, "%D0%AE", "Ю")
                rusString = Replace(rusString, "%D0%AF", "Я")
                rusString = Replace(rusString, "%D0%B0", "а")
                rusString = Replace(rusString, "%D0%B1", "б")
                rusString = Replace(rusString, "%D0%B2", "в")
                rusString = Replace(rusString, "%D0%B3", "г")
                rusString = Replace(rusString, "%D0%B4", "д")
                rusString = Replace(rusString, "%D0%B5", "е")
                rusString = Replace(rusString, "%D0%B6", "ж")
                rusString = Replace(rusString, "%D0%B7", "з")
                rusString = Replace(rusString, "%D0%B8", "и")
                rusString = Replace(rusString, "%D0%B9", "й")
                rusString = Replace(rusString, "%D0%BA", "к")
                rusString = Replace(rusString, "%D0%BB", "л")
                rusString = Replace(rusString, "%D0%BC", "м")
                rusString = Replace(rusString, "%D0%BD", "н")
                rusString = Replace(rusString, "%D0%BE", "о")
                rusString = Replace(rusString, "%D0%BF", "п")
                rusString = Replace(rusString, "%D1%80", "р")
                rusString = Replace(rusString, "%D1%81", "с")
                rusString = Replace(rusString, "%D1%82", "т")
                rusString = Replace(rusString, "%D1%83", "у")
                rusString = Replace(rusString, "%D1%84", "ф")
                rusString = Replace(rusString, "%D1%85", "х")
                rusString = Replace(rusString, "%D1%86", "ц")
                rusString = Replace(rusString, "%D1%87", "ч")
                rusString = Replace(rusString, "%D1%88", "ш")
                rusString = Replace(rusString, "%D1%89", "щ")
                rusString = Replace(rusString, "%D1%8A", "ъ")
                rusString = Replace(rusString, "%D1%8B", "ы")
                rusString = Replace(rusString, "%D1%8C", "ь")
                rusString = Replace(rusString, "%D1%8D", "э")
                rusString = Replace(rusString, "%D1%8E", "ю")
                rusString = Replace(rusString, "%D1%8F", "я")

                ' Ё and ё are handled after the main alphabet. Their escapes share no text with
                ' the earlier ones, so placing them last changes nothing.
                rusString = Replace(rusString, "%D1%91", "ё")
                rusString = Replace(rusString, "%D0%81", "Ё")
                ' Of the non-letter escapes only %20 is decoded, into a space. Every other escape,
                ' such as %2F, stays encoded.
                Return rusString.Replace("%20", " ")
            Catch ex As Exception
                ' Reflection supplies the method name for the message. The original exception's
                ' full text, stack trace included, is embedded in the new message.
                Dim methodName As String = Reflection.MethodInfo.GetCurrentMethod.Name
                Throw New Exception("ErrorIn " & methodName & " " & vbCrLf & ex.ToString)
            End Try
        End Function

        'rtf русские символы в руские символы
        Public Shared Function RusRtfToRus(ByVal rusString As String) As String
            ' Empty or Nothing input returns an empty string.
            If String.IsNullOrEmpty(rusString) Then Return ""
            Try

                rusString = Replace(rusString, "\u1040?", "А")
                rusString = Replace(rusString, "\u1041?", "Б")
                rusString = Replace(rusString, "\u1042?", "В")
                rusString = Replace(rusString, "\u1043?", "Г")
                rusString = Replace(rusString, "\u1044?", "Д")
                rusString = Replace(rusString, "\u1045?", "Е")
                rusString = Replace(rusString, "\u1046?", "Ж")
                rusString = Replace(rusString, "\u1047?", "З")
                rusString = Replace(rusString, "\u1048?", "И")
                rusString = Replace(rusString, "\u1049?", "Й")
                rusString = Replace(rusString, "\u1050?", "К")
                rusString = Replace(rusString, "\u1051?", "Л")
                rusString = Replace(rusString, "\u1052?", "М")
                rusString = Replace(rusString, "\u1053?", "Н")
                rusString = Replace(rusString, "\u1054?", "О")
                rusString = Replace(rusString, "\u1055?", "П")
                rusString = Replace(rusString, "\u1056?", "Р")
                rusString = Replace(rusString, "\u1057?", "С")
                rusString = Replace(rusString, "\u1058?", "Т")
                rusString = Replace(rusString, "\u1059?", "У")
                rusString = Replace(rusString, "\u1060?", "Ф")
                rusString = Replace(rusString, "\u1061?", "Х")
                rusString = Replace(rusString, "\u1062?", "Ц")
                rusString = Replace(rusString, "\u1063?", "Ч")
                rusString = Replace(rusString, "\u1064?", "Ш")
                rusString = Replace(rusString, "\u1065?", "Щ")
                rusString = Replace(rusString, "\u1066?", "Ъ")
                rusString = Replace(rusString, "\u1067?", "Ы")
                rusString = Replace(rusString, "\u1068?", "Ь")
                rusString = Replace(rusString, "\u1069?", "Э")
                rusString = Replace(rusString, "\u1070?", "Ю")
                rusString = Replace(rusString, "\u1071?", "Я")
                rusString = Replace(rusString, "\u1072?", "а")
                rusString = Replace(rusString, "\u1073?", "б")
                rusString = Replace(rusString, "\u1074?", "в")
                rusString = Replace(rusString, "\u1075?", "г")
                rusString = Replace(rusString, "\u1076?", "д")
                rusString = Replace(rusString, "\u1077?", "е")
                rusString = Replace(rusString, "\u1078?", "ж")
                rusString = Replace(rusString, "\u1079?", "з")
                rusString = Replace(rusString, "\u1080?", "и")
                rusString = Replace(rusString, "\u1081?", "й")
                rusString = Replace(rusString, "\u1082?", "к")
                rusString = Replace(rusString, "\u1083?", "л")
                rusString = Replace(rusString, "\u1084?", "м")
                rusString = Replace(rusString, "\u1085?", "н")
                rusString = Replace(rusString, "\u1086?", "о")
                rusString = Replace(rusString, "\u1087?", "п")
                rusString = Replace(rusString, "\u1088?", "р")
                rusString = Replace(rusString, "\u1089?", "с")
                rusString = Replace(rusString, "\u1090?", "т")
                rusString = Replace(rusString, "\u1091?", "у")
                rusString = Replace(rusString, "\u1092?", "ф")
                rusString = Replace(rusString, "\u1093?", "х")
                rusString = Replace(rusString, "\u1094?", "ц")
                rusString = Replace(rusString, "\u1095?", "ч")
                rusString = Replace(rusString, "\u1096?", "ш")
                rusString = Replace(rusString, "\u1097?", "щ")
                rusString = Replace(rusString, "\u1098?", "ъ")
                rusString = Replace(rusString, "\u1099?", "ы")
                rusString = Replace(rusString, "\u1100?", "ь")
                rusString = Replace(rusString, "\u1101?", "э")
                rusString = Replace(rusString, "\u1102?", "ю")
                rusString = Replace(rusString, "\u1103?", "я")
                rusString = Replace(rusString, "u1040?", "А")
                rusString = Replace(rusString, "u1041?", "Б")
                rusString = Replace(rusString, "u1042?", "В")
                rusString = Replace(rusString, "u1043?", "Г")
                rusString = Replace(rusString, "u1044?", "Д")
                rusString = Replace(rusString, "u1045?", "Е")
                rusString = Replace(rusString, "u1046?", "Ж")
                rusString = Replace(rusString, "u1047?", "З")
                rusString = Replace(rusString, "u1048?", "И")
                rusString = Replace(rusString, "u1049?", "Й")
                rusString = Replace(rusString, "u1050?", "К")
                rusString = Replace(rusString, "u1051?", "Л")
                rusString = Replace(rusString, "u1052?", "М")
                rusString = Replace(rusString, "u1053?", "Н")
                rusString = Replace(rusString, "u1054?", "О")
                rusString = Replace(rusString, "u1055?", "П")
                rusString = Replace(rusString, "u1056?", "Р")
                rusString = Replace(rusString, "u1057?", "С")
                rusString = Replace(rusString, "u1058?", "Т")
                rusString = Replace(rusString, "u1059?", "У")
                rusString = Replace(rusString, "u1060?", "Ф")
                rusString = Replace(rusString, "u1061?", "Х")
                rusString = Replace(rusString, "u1062?", "Ц")
                rusString = Replace(rusString, "u1063?", "Ч")
                rusString = Replace(rusString, "u1064?", "Ш")
                rusString = Replace(rusString, "u1065?", "Щ")
                rusString = Replace(rusString, "u1066?", "Ъ")
                rusString = Replace(rusString, "u1067?", "Ы")
                rusString = Replace(rusString, "u1068?", "Ь")
                rusString = Replace(rusString, "u1069?", "Э")
                rusString = Replace(rusString, "u1070?", "Ю")
                rusString = Replace(rusString, "u1071?", "Я")
                rusString = Replace(rusString, "u1072?", "а")
                rusString = Replace(rusString, "u1073?", "б")
                rusString = Replace(rusString, "u1074?", "в")
                rusString = Replace(rusString, "u1075?", "г")
                rusString = Replace(rusString, "u1076?", "д")
                rusString = Replace(rusString, "u1077?", "е")
                rusString = Replace(rusString, "u1078?", "ж")
                rusString = Replace(rusString, "u1079?", "з")
                rusString = Replace(rusString, "u1080?", "и")
                rusString = Replace(rusString, "u1081?", "й")
                rusString = Replace(rusString, "u1082?", "к")
                rusString = Replace(rusString, "u1083?", "л")
                rusString = Replace(rusString, "u1084?", "м")
                rusString = Replace(rusString, "u1085?", "н")
                rusString = Replace(rusString, "u1086?", "о")
                rusString = Replace(rusString, "u1087?", "п")
                rusString = Replace(rusString, "u1088?", "р")
                rusString = Replace(rusString, "u1089?", "с")
                rusString = Replace(rusString, "u1090?", "т")
                rusString = Replace(rusString, "u1091?", "у")
                rusString = Replace(rusString, "u1092?", "ф")
                rusString = Replace(rusString, "u1093?", "х")
                rusString = Replace(rusString, "u1094?", "ц")
                rusString = Replace(rusString, "u1095?", "ч")
                rusString = Replace(rusString, "u1096?", "ш")
                rusString = Replace(rusString, "u1097?", "щ")
                rusString = Replace(rusString, "u1098?", "ъ")
                rusString = Replace(rusString, "u1099?", "ы")
                rusString = Replace(rusString, "u1100?", "ь")
                rusString = Replace(rusString, "u1101?", "э")
                rusString = Replace(rusString, "u1102?", "ю")
                rusString = Replace(rusString, "u1103?", "я")
                Return rusString
            Catch ex As Exception
                ' The error is wrapped the same way as in RusUriToRus, with the method name found
                ' by reflection.
                Dim methodName As String = Reflection.MethodInfo.GetCurrentMethod.Name
                Throw New Exception("ErrorIn " & methodName & " " & vbCrLf & ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Converts %u escapes with four hex digits, written with lowercase a to f, into Cyrillic
        ''' letters, including Ё and ё. For example, %u041f%u0440%u0438 becomes При. Unlike
        ''' RusUriToRus, it leaves %20 and every other escape untouched.
        ''' </summary>
        Public Shared Function RusUriRequestToRus(rusString As String) As String
            ' Empty or Nothing input returns an empty string, as in the other converters.
            If String.IsNullOrEmpty(rusString) Then Return ""
            Try

                rusString = Replace(rusString, "%u0410", "А")
                rusString = Replace(rusString, "%u0411", "Б")
                rusString = Replace(rusString, "%u0412", "В")
                rusString = Replace(rusString, "%u0413", "Г")
                rusString = Replace(rusString, "%u0414", "Д")
                rusString = Replace(rusString, "%u0415", "Е")
                rusString = Replace(rusString, "%u0401", "Ё")
                rusString = Replace(rusString, "%u0416", "Ж")
                rusString = Replace(rusString, "%u0417", "З")
                rusString = Replace(rusString, "%u0418", "И")
                rusString = Replace(rusString, "%u0419", "Й")
                rusString = Replace(rusString, "%u041a", "К")
                rusString = Replace(rusString, "%u041b", "Л")
                rusString = Replace(rusString, "%u041c", "М")
                rusString = Replace(rusString, "%u041d", "Н")
                rusString = Replace(rusString, "%u041e", "О")
                rusString = Replace(rusString, "%u041f", "П")
                rusString = Replace(rusString, "%u0420", "Р")
                rusString = Replace(rusString, "%u0421", "С")
                rusString = Replace(rusString, "%u0422", "Т")
                rusString = Replace(rusString, "%u0423", "У")
                rusString = Replace(rusString, "%u0424", "Ф")
                rusString = Replace(rusString, "%u0425", "Х")
                rusString = Replace(rusString, "%u0426", "Ц")
                rusString = Replace(rusString, "%u0427", "Ч")
                rusString = Replace(rusString, "%u0428", "Ш")
                rusString = Replace(rusString, "%u0429", "Щ")
                rusString = Replace(rusString, "%u042a", "Ъ")
                rusString = Replace(rusString, "%u042b", "Ы")
                rusString = Replace(rusString, "%u042c", "Ь")
                rusString = Replace(rusString, "%u042d", "Э")
                rusString = Replace(rusString, "%u042e", "Ю")
                rusString = Replace(rusString, "%u042f", "Я")
                rusString = Replace(rusString, "%u0430", "а")
                rusString = Replace(rusString, "%u0431", "б")
                rusString = Replace(rusString, "%u0432", "в")
                rusString = Replace(rusString, "%u0433", "г")
                rusString = Replace(rusString, "%u0434", "д")
                rusString = Replace(rusString, "%u0435", "е")
                rusString = Replace(rusString, "%u0451", "ё")
                rusString = Replace(rusString, "%u0436", "ж")
                rusString = Replace(rusString, "%u0437", "з")
                rusString = Replace(rusString, "%u0438", "и")
                rusString = Replace(rusString, "%u0439", "й")
                rusString = Replace(rusString, "%u043a", "к")
                rusString = Replace(rusString, "%u043b", "л")
                rusString = Replace(rusString, "%u043c", "м")
                rusString = Replace(rusString, "%u043d", "н")
                rusString = Replace(rusString, "%u043e", "о")
                rusString = Replace(rusString, "%u043f", "п")
                rusString = Replace(rusString, "%u0440", "р")
                rusString = Replace(rusString, "%u0441", "с")
                rusString = Replace(rusString, "%u0442", "т")
                rusString = Replace(rusString, "%u0443", "у")
                rusString = Replace(rusString, "%u0444", "ф")
                rusString = Replace(rusString, "%u0445", "х")
                rusString = Replace(rusString, "%u0446", "ц")
                rusString = Replace(rusString, "%u0447", "ч")
                rusString = Replace(rusString, "%u0448", "ш")
                rusString = Replace(rusString, "%u0449", "щ")
                rusString = Replace(rusString, "%u044a", "ъ")
                rusString = Replace(rusString, "%u044b", "ы")
                rusString = Replace(rusString, "%u044c", "ь")
                rusString = Replace(rusString, "%u044d", "э")
                rusString = Replace(rusString, "%u044e", "ю")
                rusString = Replace(rusString, "%u044f", "я")
                Return rusString
            Catch ex As Exception
                ' Same wrapping as in RusUriToRus.
                Dim methodName As String = Reflection.MethodInfo.GetCurrentMethod.Name
                Throw New Exception("ErrorIn " & methodName & " " & vbCrLf & ex.ToString)
            End Try
        End Function


        ''' <summary>
        ''' This is the only instance method in the class; it touches no instance state but still
        ''' needs an HtmlHelper object. Each line replaces a two-character sequence built with Chr
        ''' by one Cyrillic letter. Chr maps codes above 127 through the current ANSI code page, so
        ''' the exact characters in each pair, and so which input matches, depend on that setting.
        ''' </summary>
        Public Function RusUri2Rus(ByVal rusString As String) As String
            If String.IsNullOrEmpty(rusString) Then Return ""
            Try
                ' Lines run one after another over the partly converted string, so each later pair
                ' is searched in text that earlier lines have already changed.
                rusString = rusString.Replace(Chr(208) & Chr(144), "А")
                rusString = rusString.Replace(Chr(208) & Chr(145), "Б")
                rusString = rusString.Replace(Chr(208) & Chr(146), "В")
                rusString = rusString.Replace(Chr(208) & Chr(147), "Г")
                rusString = rusString.Replace(Chr(208) & Chr(148), "Д")
                rusString = rusString.Replace(Chr(208) & Chr(149), "Е")
                rusString = rusString.Replace(Chr(208) & Chr(150), "Ж")
                rusString = rusString.Replace(Chr(208) & Chr(151), "З")
                rusString = rusString.Replace(Chr(208) & Chr(152), "И")
                rusString = rusString.Replace(Chr(208) & Chr(153), "Й")
                rusString = rusString.Replace(Chr(208) & Chr(154), "К")
                rusString = rusString.Replace(Chr(208) & Chr(155), "Л")
                rusString = rusString.Replace(Chr(208) & Chr(156), "М")
                rusString = rusString.Replace(Chr(208) & Chr(157), "Н")
                rusString = rusString.Replace(Chr(208) & Chr(158), "О")
                rusString = rusString.Replace(Chr(208) & Chr(159), "П")
                rusString = rusString.Replace(Chr(208) & Chr(160), "Р")
                rusString = rusString.Replace(Chr(208) & Chr(161), "С")
                rusString = rusString.Replace(Chr(208) & Chr(162), "Т")
                rusString = rusString.Replace(Chr(208) & Chr(163), "У")
                rusString = rusString.Replace(Chr(208) & Chr(164), "Ф")
                rusString = rusString.Replace(Chr(208) & Chr(165), "Х")
                rusString = rusString.Replace(Chr(208) & Chr(166), "Ц")
                rusString = rusString.Replace(Chr(208) & Chr(167), "Ч")
                rusString = rusString.Replace(Chr(208) & Chr(168), "Ш")
                rusString = rusString.Replace(Chr(208) & Chr(169), "Щ")
                rusString = rusString.Replace(Chr(208) & Chr(170), "Ъ")
                rusString = rusString.Replace(Chr(208) & Chr(171), "Ы")
                rusString = rusString.Replace(Chr(208) & Chr(172), "Ь")
                rusString = rusString.Replace(Chr(208) & Chr(173), "Э")
                rusString = rusString.Replace(Chr(208) & Chr(174), "Ю")
                rusString = rusString.Replace(Chr(208) & Chr(175), "Я")
                rusString = rusString.Replace(Chr(208) & Chr(176), "а")
                rusString = rusString.Replace(Chr(208) & Chr(177), "б")
                rusString = rusString.Replace(Chr(208) & Chr(178), "в")
                rusString = rusString.Replace(Chr(208) & Chr(179), "г")
                rusString = rusString.Replace(Chr(208) & Chr(180), "д")
                rusString = rusString.Replace(Chr(208) & Chr(181), "е")
                rusString = rusString.Replace(Chr(208) & Chr(182), "ж")
                rusString = rusString.Replace(Chr(208) & Chr(183), "з")
                rusString = rusString.Replace(Chr(208) & Chr(184), "и")
                rusString = rusString.Replace(Chr(208) & Chr(185), "й")
                rusString = rusString.Replace(Chr(208) & Chr(186), "к")
                rusString = rusString.Replace(Chr(208) & Chr(187), "л")
                rusString = rusString.Replace(Chr(208) & Chr(188), "м")
                rusString = rusString.Replace(Chr(208) & Chr(189), "н")
                rusString = rusString.Replace(Chr(208) & Chr(190), "о")
                rusString = rusString.Replace(Chr(208) & Chr(191), "п")
                rusString = rusString.Replace(Chr(209) & Chr(128), "р")
                rusString = rusString.Replace(Chr(209) & Chr(129), "с")
                rusString = rusString.Replace(Chr(209) & Chr(130), "т")
                rusString = rusString.Replace(Chr(209) & Chr(131), "у")
                rusString = rusString.Replace(Chr(209) & Chr(132), "ф")
                rusString = rusString.Replace(Chr(209) & Chr(133), "х")
                rusString = rusString.Replace(Chr(209) & Chr(134), "ц")
                rusString = rusString.Replace(Chr(209) & Chr(135), "ч")
                rusString = rusString.Replace(Chr(209) & Chr(136), "ш")
                rusString = rusString.Replace(Chr(209) & Chr(137), "щ")
                rusString = rusString.Replace(Chr(209) & Chr(138), "ъ")
                rusString = rusString.Replace(Chr(209) & Chr(139), "ы")
                rusString = rusString.Replace(Chr(209) & Chr(140), "ь")
                rusString = rusString.Replace(Chr(209) & Chr(141), "э")
                rusString = rusString.Replace(Chr(209) & Chr(142), "ю")
                rusString = rusString.Replace(Chr(209) & Chr(143), "я")
                rusString = rusString.Replace(Chr(209) & Chr(145), "ё")
                rusString = rusString.Replace(Chr(208) & Chr(129), "Ё")
                ' As in RusUriToRus, %20 becomes a space and other escapes stay.
                Return rusString.Replace("%20", " ")
            Catch ex As Exception
                ' Any failure is swallowed and yields an empty string, while the other converters
                ' rethrow.
                Return ""
            End Try

        End Function

        Public Enum HrefType
            All
            External
            Internal
            InternalBookMark
        End Enum


    End Class
End Namespace
