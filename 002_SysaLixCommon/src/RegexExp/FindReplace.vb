Option Explicit On
Option Strict On
Imports System.Text.RegularExpressions
Imports SysaLix.Common.IO
Imports SysaLix.Common.Helper
Imports SysaLix.Common.Logger.FixIt

Namespace RegexExp

	''' <summary>
	''' This is the main class.
	''' <example>
	'''     <code>
	'''     FindReplace test = new FindReplace();
	'''     test.TextToParse = stringOrFilePath; // INI file path
	'''     test.ParseHTML(); // just the tags (<xxx>) (RegEx pattern: "<[^>]*>")
	'''     test.ParseLinks(); // links (<a href="zzz">my text</a>) (RegEx pattern: "<a[^>]*?href\s*=\s*[\"']?([^'\">]+?)[ '\"]?>([^>]*)</A>")
	'''     test.ParseEmails(); // mailto:xxx (<a href="mailto:zzz">my text</a>) (RegEx pattern: "<a[^>]*?href\s*=\s*[\"']?(mailto:[^'\">]+?)[ '\"]?>([^>]*)</A>")
	'''     test.ParseImages(); // pictures links (<img src="zzz">) (RegEx pattern: "<img[^>]*?src\s*=\s*[\"']?([^'\">]+?)[ '\"]?>")
	'''     </code>
	''' </example>
	''' </summary>
	Public Class FindReplace

#Region "My variables"
		' Variables
		Private m_NumberFound As Integer
		Private m_TextToParse As String
		Private m_CurrentExpression As String
		Private m_NumberOfGroups As Integer
		Private m_Abort As Boolean
#End Region

		' The ClientThread
		Private ClientThread As Threading.Thread

		' Name of the ClientThread
		Private m_ThreadName As String

#Region "Regular Expressions Patterns"

		' Constant containing a regular expression pattern for HTML parsing
		Private Const HTMLEXP As String = "<[^>]*>"

		' Constant containing a regular expression pattern for links parsing
		Private Const LinksEXP As String = "<a[^>]*?href\s*=\s*[""' ]?([^'"">]+?)[ '""]?>([^>]*)</A>"

		' Constant containing a regular expression pattern for Mails parsing
		Private Const MailsEXP As String = "<a[^>]*?href\s*=\s*[""' ]?(mailto:[^'"">]+?)[ '""]?>([^>]*)</A>"

		' Constant containing a regular expression pattern for images parsing
		Private Const ImageEXP As String = "<img[^>]*?src\s*=\s*[""' ]?([^'"">]+?)[ '""]?>"
#End Region

		' Names of RegexOptions as strings
		Public Const IgnoreCase As String = "RegexOptions.IgnoreCase"
		''' <summary>
		''' These strings use the "RegexOptions.Name" spelling that GetRegexOptionsNumber accepts.
		''' Several can be joined with ", ".
		''' </summary>
		Public Const Multiline As String = "RegexOptions.Multiline"
		Public Const Singleline As String = "RegexOptions.Singleline"
		Public Const ExplicitCapture As String = "RegexOptions.ExplicitCapture"
		Public Const RightToLeft As String = "RegexOptions.RightToLeft"
		Public Const IgnorePatternWhitespace As String = "RegexOptions.IgnorePatternWhitespace"
		Public Const Compiled As String = "RegexOptions.Compiled"

		''' <summary>
		''' ParseThread accessor
		''' </summary>
		<System.ComponentModel.DefaultValue(GetType(String), "ParseThread")> _
		 Public Property ThreadName() As String
			Get
				' DefaultValue is designer metadata only; the field itself starts as Nothing.
				Return m_ThreadName
			End Get
			Set(ByVal Value As String)
				m_ThreadName = Value
			End Set
		End Property

		''' <summary>
		''' TextToParse accessor
		''' </summary>
		<System.ComponentModel.DefaultValue(GetType(String), "")> _
		 Public Property TextToParse() As String
			Get
				Return m_TextToParse
			End Get
			Set(ByVal Value As String)
				' Plain assignment: unlike the constructor that takes input, a file path given
				' here is not loaded.
				m_TextToParse = Value
			End Set
		End Property

		''' <summary>
		''' NumberFound accessor
		''' </summary>
		<System.ComponentModel.DefaultValue(GetType(Integer), "0")> _
		 Public ReadOnly Property NumberFound() As Integer
			Get
				' The worker raises this after each match, so reading it mid-parse gives progress.
				' Each Parse call resets it to 0.
				Return m_NumberFound
			End Get
		End Property

		''' <summary>
		''' Abort accessor
		''' </summary>
		<System.ComponentModel.DefaultValue(GetType(Boolean), "False")> _
		 Public Property Abort() As Boolean
			Get
				Return m_Abort
			End Get
			Set(ByVal Value As Boolean)
				' The worker reads this flag. Each Parse call resets it to False before starting.
				m_Abort = Value
			End Set
		End Property

		''' <summary>
		''' Standard constructor
		''' </summary>
		Public Sub New()

		End Sub

		''' <summary>
		''' Contstructor with text to parse
		''' </summary>
		''' <param name="input">To parse (can be a file path to an HTML, XML, XSLT, PHP, ASP or whatever file...)</param>
		Public Sub New(ByVal input As String)
			' Nothing, empty strings and strings longer than 256 characters are always kept as
			' literal text. A shorter string is loaded as file contents only when a file exists at
			' that path.
			If input Is Nothing OrElse input = "" OrElse input.Length > 256 Then
				m_TextToParse = input
			Else
				If Not System.IO.File.Exists(input) Then
					m_TextToParse = input
				Else
					m_TextToParse = FilesAndDir.FileToString(input, "", "")
				End If
			End If
		End Sub


#Region "Events"

		''' <summary>
		''' Occurs just before the parsing begins
		''' </summary>
		Public Event ParseStarted()

		''' <summary>
		''' Occurs when the parsing is done, or has failed and its error was reported through Wrapper.ShowError
		''' </summary>
		Public Event ParseFinished()

		''' <summary>
		''' Occurs when a match is found
		''' </summary>
		''' <param name="items">Items found (array containing all blocks requested, thus a <a href="Link">LinkText</a> request will return an array of 2 items: item(0) = Link,item(1) = LinkText )</param>
		Public Event MatchFound(ByVal items() As String)

#End Region

		''' <summary>
		''' Parse for tags
		''' </summary>
		Public Sub ParseHTML()
			m_NumberFound = 0
			m_Abort = False
			m_CurrentExpression = HTMLEXP
			m_NumberOfGroups = 1
			StartThread()
		End Sub

		''' <summary>
		''' Parse for links
		''' </summary>
		Public Sub ParseLinks()
			m_NumberFound = 0
			m_Abort = False
			' Items gets indexes 0 to 2: Items(0) is the whole matched anchor tag, Items(1) the
			' href value, Items(2) the link text.
			m_CurrentExpression = LinksEXP
			m_NumberOfGroups = 2
			StartThread()
		End Sub

		''' <summary>
		''' Parse for emails
		''' </summary>
		Public Sub ParseEmails()
			m_NumberFound = 0
			m_Abort = False
			m_CurrentExpression = MailsEXP
			m_NumberOfGroups = 2
			StartThread()
		End Sub

		''' <summary>
		''' Parse for images
		''' </summary>
		Public Sub ParseImages()
			m_NumberFound = 0
			m_Abort = False
			' Items gets indexes 0 and 1: Items(0) is the whole img tag, Items(1) the src value.
			m_CurrentExpression = ImageEXP
			m_NumberOfGroups = 1
			StartThread()
		End Sub

		''' <summary>
		''' Parse for custom expression
		''' </summary>
		''' <param name="regEXP">Regular expression</param>
		''' <param name="numOfGroups">Numbers of groups that you want to retrieve</param>
		Public Sub ParseCustom(ByVal regEXP As String, ByVal numOfGroups As Integer)
			m_NumberFound = 0
			m_Abort = False
			m_CurrentExpression = regEXP
			' numOfGroups counts entries including group 0, and the Dim in DoParse takes an upper
			' index, so 1 is subtracted. For example, 3 gives Items(0) to Items(2). A value of 0
			' gives an empty array, and the group loop then never runs.
			m_NumberOfGroups = numOfGroups - 1
			StartThread()
		End Sub

		''' <summary>
		''' Every Parse call starts a new thread that reads the shared fields. Those fields must
		''' stay unchanged until ParseFinished is raised.
		''' </summary>
		Private Sub StartThread()
			ClientThread = New Threading.Thread(AddressOf DoParse)
			' The name is set before Start, and it stays Nothing unless ThreadName was assigned.
			ClientThread.Name = m_ThreadName
			ClientThread.Start()
		End Sub

		' the parsing routine
		Private Sub DoParse()

			Try
				' occurs after the thread begin
				RaiseEvent ParseStarted()
				' IgnoreCase is what lets the closing "</A>" in the link and mail patterns match
				' "</a>", and "<a" or "<img" match upper-case tags.
				Dim rRegex As New Regex(m_CurrentExpression, RegexOptions.IgnoreCase)
				Dim Match As Match = rRegex.Match(m_TextToParse)
				' This one array is reused for every match, so each MatchFound handler gets the same
				' instance with its values overwritten. A handler that keeps values must copy them
				' before returning.
				Dim Items(m_NumberOfGroups) As String
				Dim I As Integer
				' loops into the matches
				While Match.Success
					' Abort is checked once per match, so a running parse stops only between matches.
					' ParseFinished is still raised afterwards.
					If m_Abort Then Exit While
					m_NumberFound += 1

					' get each groups
					For I = 0 To m_NumberOfGroups
						Items(I) = Match.Groups(I).ToString
					Next

					' The Parse events are raised on the worker thread, not the caller's thread.
					' Handlers that touch UI controls must marshal back to the UI thread themselves.
					RaiseEvent MatchFound(Items)

					Match = Match.NextMatch
				End While
			Catch ex As Exception
				' An invalid pattern or a missing text is reported here, since an exception left
				' on this worker thread would end the process; ParseFinished still follows.
				Logger.Wrapper.ShowError("Ошибка в FindReplace.DoParse (Разбор текста по образцу)" & vbNewLine & _
										 "данные в момент ошибки" & vbNewLine & _
										 "m_CurrentExpression(Образец - регулярное выражение) = " & m_CurrentExpression & vbNewLine & vbNewLine & _
										 ErrorDetails(ex), Constants.MessageType.Errors, False, False, False)
			End Try
			' After this, TextToParse no longer holds the parsed text. It must be set again before
			' another parse or any Replace or Get call on this instance; a ParseFinished handler
			' may set it and start one.
			m_TextToParse = Nothing 'clear the text (free memory)
			' occurs when the parse ends, after an error too
			RaiseEvent ParseFinished()

		End Sub


        ''' <summary>
        ''' Заменяет найденное сущ.рег.выражение или возвращает оригинальный текст.
        ''' </summary>
        ''' <param name="regexExp">Сущ.рег.выражение.</param>
        ''' <param name="replacement">Выражение, на которое необходимо заменить найденное.</param>
        ''' <param name="bError">Если ошибка - True.</param>
        ''' <returns>Возвращает строку, заменённую согласно рег.выражению, если совпадений нет - пустую строку</returns>
		Public Function Replace(ByVal regexExp As String, _
								ByVal replacement As String, _
								Optional ByRef bError As Boolean = False, _
                                Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC) As String

            ' Empty text returns "". An empty pattern or a Nothing replacement returns the text as
            ' it is.
            If Me.TextToParse Is Nothing Or Me.TextToParse = "" Then Return "" 'пустой текст
            If regexExp Is Nothing OrElse regexExp = "" OrElse replacement Is Nothing Then Return TextToParse
            Try
                Dim rRegexs As Regex = regexEnums(regexExp, regexOption)
                ' When nothing matches, this method returns "" rather than the original text.
                ' Callers such as RegexFolderReplacement and RegexsStringReplacement rely on that
                ' empty result to mean "no change".
                If rRegexs.Match(m_TextToParse).Success Then
                    Return rRegexs.Replace(m_TextToParse, replacement)
                Else
                    Return ""
                End If
            Catch ex As Exception
                ' Any failure, including an invalid pattern, is rethrown with the arguments and
                ' the inner error details in the message.
                Throw New Exception("Ошибка в FindReplace.Replace (Замена по образцу)" & _
                                    vbNewLine & "данные в момент ошибки" & vbNewLine & _
                                    "regexExp(Образец, который ищем - регулярное выражение) = " & regexExp.ToString & vbNewLine & _
                                    "replacement(На что меняем) = " & replacement.ToString & vbNewLine & _
                                    "regexOption(Опции Regex выражения) = " & regexOption.ToString & _
                                    vbNewLine & vbNewLine & ErrorDetails(ex))
            End Try
        End Function

        ''' <summary>
        ''' Обычная замена по сущ рег выражениям
        ''' </summary>
        ''' <param name="regexExp">Образец для поиска</param>
        ''' <param name="replacement">текст на который заменяем</param>
        ''' <param name="regexOption">Опции Regex обработки (если не задано RegexOptions, то по умолчанию задают:
        ''' .IgnoreCase/Игнорировать регистр/
        ''' .Multiline/Многострочный (считать рег.выражение многострочным) Однострочных не бывает.
        ''' У них просто нет переносов строк.../
        ''' .Singleline/(При обработке текста считать текст однострочным, иначе будут проблемы с HTML или любой 
        ''' другой многострочной разметкой)/
        ''' .IgnorePatternWhitespace/(Игнорировать пустые пробелы в рег. выраж: \space, \tab, и другие символы Escape)/
        ''' .Compiled/Скомпилировать регулярное выражение для его более быстрой обработки/)</param>
        '''<returns>если пустой текст, то Text=String.Empty, выберает все похожие на образец, если образец пустой то возвращает просто Text</returns>
        Public Function Replace2(ByVal regexExp As String, _
                                    ByVal replacement As String, _
                                    Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC _
                                    ) As String
            If Me.TextToParse Is Nothing Or Me.TextToParse = "" Then Return "" 'пустой текст
            If regexExp Is Nothing OrElse regexExp = "" OrElse replacement Is Nothing Then Return Me.TextToParse
            Try
                Dim rRegexs As Regex = regexEnums(regexExp, regexOption)
                If rRegexs.Match(m_TextToParse).Success Then
                    Return rRegexs.Replace(m_TextToParse, replacement)
                Else
                    ' Unlike Replace, a text with no match comes back unchanged.
                    Return Me.TextToParse
                End If
            Catch ex As Exception
                Throw New Exception("Error in FindReplace.Replace2 " & vbNewLine & _
                                    "error detail: " & _
                                    vbNewLine & "regexExp = " & regexExp.ToString & _
                                    vbNewLine & "replacement = " & replacement.ToString & _
                                    vbNewLine & "regexOption = " & regexOption.ToString & _
                                    vbNewLine & vbNewLine & ErrorDetails(ex))
            End Try
        End Function


		''' <summary>
		''' Метод замены самого на себя или заданного выражения на заданное
		''' </summary>
		''' <param name="regexExp">Выражение, которые меняем</param>
		''' <param name="replacement">Выражение, на которое меняем: "myClass=$1></a>" , $1 - то, что нужно взять
		''' из выражения и подставить на его место в replacement</param>
		''' <returns>Строка в которой совпадения меняются</returns>
		Public Function ReplaceMatchItSelf(ByVal regexExp As String, ByVal replacement As String, _
										   Optional ByRef bError As Boolean = False, _
									  Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC) _
									   As String
			Try
				Dim rRegexs As Regex = regexEnums(regexExp, regexOption)
				Dim objMatch As Match = rRegexs.Match(m_TextToParse)

				Dim strRowString As String
                Dim sArray() As String = Nothing
				Dim iCounter As Short = -1
				While objMatch.Success
					' Zero-length matches are skipped, so patterns that can match empty input do
					' not add blank entries.
					If objMatch.Value.Length > 0 Then
						' The counter is a Short. More than 32767 non-empty matches overflows it,
						' and the Catch below then returns the error text.
						iCounter += 1s
						ReDim Preserve sArray(iCounter)
						sArray(iCounter) = objMatch.Value & "></\" & "><"
					End If
					objMatch = objMatch.NextMatch
				End While
				If sArray Is Nothing Then
					Return m_TextToParse
				End If
				sArray = Helper.Strings.HashTableToArray(Helper.Strings.ArrayToHashTable(sArray, Nothing, "></\" & "><", False, ""), "?")

				Dim i As Short
				For i = 0s To CType(sArray.GetUpperBound(0), Short)
					If sArray(i) IsNot Nothing Then
						' Every occurrence of the marker "></\str/\regex/\><" in replacement is
						' swapped for the matched text. For example, replacement "[" & marker &
						' "]" with match "abc" gives "[abc]".
						strRowString = replacement.Replace("></\" & "str/\reg" & "ex/\" & "><", sArray(i))
						' String.Replace changes every occurrence of the matched text anywhere in
						' the text, not only at the positions the regex matched. The result is
						' also stored back into TextToParse.
						m_TextToParse = m_TextToParse.Replace(sArray(i), strRowString)
					End If
				Next
				bError = False
				Return m_TextToParse
			Catch ex As Exception
				' On failure bError is set True and the error description is returned in place of
				' the text, and nothing is thrown.
				bError = True
				Return "Ошибка в Function ReplaceMatchItSelf" & vbNewLine & _
						   "Данные в момент возникновения ошибки" & vbNewLine & _
						   "regexExp(Образец - регулярное выражение) = " & regexExp.ToString & vbNewLine & _
						   "replacement(На что меняем) = " & replacement.ToString & vbNewLine & _
						   ErrorDetails(ex)
			End Try
		End Function
		''' <summary>
		''' Единственное совпадение сейчас работает неправильно
		''' </summary>
		''' <returns>Единственное совпадение</returns>
		Public Function GetOneMatch(ByVal regexString As String, Optional ByRef isError As Boolean = False, _
							   Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC) _
						 As String

			If Me.TextToParse Is Nothing OrElse Me.TextToParse = "" _
			  OrElse regexString Is Nothing OrElse regexString = "" Then Return Nothing
			Try
				Dim dArrayList As New ArrayList

				dArrayList = GetMatchArrayList(regexString, isError, regexOption, False)
				If dArrayList Is Nothing Or dArrayList.Count = 0 Then
					Return ""
				End If

				' Returns the first non-empty match. After a pattern error, this is
				' GetMatchArrayList's message, with isError set True.
				Return dArrayList.Item(0).ToString
			Catch ex As Exception
				Return Nothing
			End Try
		End Function

        ''' <summary>
        ''' Функция возвращает строку (номер) в матрице в которой содержится образец (патерн), 
        ''' задаваемый параметром "search"
        ''' </summary>
        ''' <param name="stringArray">Матрица строк в которой происходит поиск, пробелы вначале 
        ''' и в конце должны быть удалены. </param>
        ''' <param name="search">Что ищем (regex выражение)</param>
        ''' <param name="first">Начальный номер строки в матрице</param>
        ''' <param name="last">Последний номер строки</param>
        ''' <param name="direction">Направление поиска сверху=TRUE или снизу=False</param>
        ''' <returns>номер строки (integer), если не обнаружил, то -1</returns>
        Public Function GetMatchFromArrayLine(ByVal stringArray() As String, _
                                  ByVal search As String, _
                                  ByVal first As Short, _
                                  ByVal last As Short, _
                                  ByVal direction As Boolean, _
                                  Optional ByVal filter As String = "", _
                                  Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC _
                              ) As Short
            Dim x As Short
            Dim stepSize As Short = 1s
            Dim i As Short
            ' A separate instance is used, so this instance's TextToParse is left untouched by the
            ' search.
            Dim frgx As New FindReplace
            Dim f() As String = {""} 'фильтр
            If filter.Length > 0 Then
                f = filter.Split(","c)
            End If
            x = -1s
            ' For a bottom-up search the bounds are swapped and the step becomes -1. For example,
            ' first=2, last=5 scans 5, 4, 3, 2.
            If direction = False Then
                stepSize = -1s
                Dim tmp As Short = first
                first = last
                last = tmp
            End If
            Try
                ' first and last must lie inside stringArray. An index outside it raises an
                ' exception that is wrapped below.
                For i = first To last Step stepSize
                    Dim line As String = stringArray(i)
                    If stringArray(i) IsNot Nothing Then
                        Dim j As Short
                        For j = 0s To CType(f.GetUpperBound(0), Short)
                            If f(j) = "" OrElse line.IndexOf(f(j)) <> 0 Then
                                frgx.TextToParse = line
                                ' GetOneMatch returns Nothing for an empty line or a failed
                                ' pattern. In VB, Nothing = "" is True, so such lines count as no
                                ' match.
                                If Not frgx.GetOneMatch(search, , regexOption) = "" Then
                                    x = i
                                    Return x
                                End If
                            End If
                        Next j
                    End If
                Next i
                Return x
            Catch ex As Exception
                Throw New Exception("Ошибка в GetMatchFromArrayLine (Возвращает номер строки в которой содержится данный образец)" & vbNewLine & _
                                    "данные в момент ошибки" & vbNewLine & _
                                    "stringArray(Матрица строк в которой происходит поиск, пробелы вначале и в конце должны быть удалены) = " & stringArray.ToString & vbNewLine & _
                                    "search(Что ищем (regex выражение)) = " & search.ToString & vbNewLine & _
                                    "first(Начальный номер строки в матрице) = " & first.ToString & vbNewLine & _
                                    "last(Последний номер строки) = " & last.ToString & vbNewLine & _
                                    "direction(Направление поиска сверху=TRUE или снизу=False) = " & direction.ToString & vbNewLine & _
                                    "filter(Фильтр пропускаемых строк) = " & filter.ToString & vbNewLine & vbNewLine & vbNewLine & ErrorDetails(ex))
            End Try
        End Function

		''' <summary>
		''' Ищет совпадение и дает массив совпадений. Мощная функция на основе класса .Net System.Text.RegularExpressions.RegularExpressions
		''' </summary>
		''' <param name="regexString">выражение, которое необходимо найти в строке. Необходимо помнить, что имя группы
		''' при объявлении задается так: (?&lt;имя_группы>). Имя группы не может содержать символов типа = & и т.д.
		''' допускаются только Word-символы (буквы, цифры и знак подчеркивания)</param>
		''' <param name="bError">Метод выдает буль, ошибка или нет - см. пар-р</param>
		''' <param name="regexOption">Опции по обработки рег. выражений (берется из перечисления)</param>
		''' <param name="sort">Сортировать или нет массив совпадений</param>
		''' <returns>Массив совпадений на основе пар-ра regexString.</returns>
		Public Function GetMatchArrayList(ByVal regexString As String, _
							  Optional ByRef bError As Boolean = False, _
							  Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC, _
							  Optional ByVal sort As Boolean = False _
							  ) As ArrayList


			' For empty text or an empty pattern this returns Nothing, not an empty list, so
			' callers must test for Nothing before using Count.
			If Me.TextToParse Is Nothing OrElse Me.TextToParse = "" _
			  OrElse regexString Is Nothing OrElse regexString = "" Then Return Nothing

			Dim dArrayList As New ArrayList
			Try
				Dim rRegexs As Regex = regexEnums(regexString, regexOption)
				Dim objMatch As Match = rRegexs.Match(m_TextToParse)
				Do While objMatch.Success
					' Zero-length matches are dropped. For example, "\d*" on "a1" yields only "1".
					If objMatch.Value.Length > 0 Then
						dArrayList.Add(objMatch.Value)
					End If
					objMatch = objMatch.NextMatch
				Loop
				bError = False
				' Sort uses the default comparer, which is a culture-aware string comparison.
				If sort Then dArrayList.Sort()
				Return dArrayList
			Catch ex As Exception
				bError = True
				' On a pattern error, the list holds this message as its only entry. Only bError
				' tells it apart from a real match.
				dArrayList.Add("В процедуре GetMatch - ошибка, sRegex=" & regexString)
				Return dArrayList
			End Try
		End Function

		''' <summary>
		''' Метод получает объект совпадения Match, по RegexExp
		''' </summary>
		''' <param name="RegexExp">строка регулярного выражения</param>
		''' <param name="bError">Ошибка или нет</param>
		''' <param name="regexOption">Опции обработки регулярных выражение</param>
		''' <remarks>Из этого объекта можно получать MatchCollection (коллекция совпавших объектов), затем
		''' получить из него Match (Объект с единственным ответом на regexp запрос), дальше - 
		''' все group в котором необходимый ответ</remarks>
		Public Function GetMatchObject(ByVal RegexExp As String, _
							  Optional ByRef bError As Boolean = False, _
							  Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC) As Match
			Try
				Dim rRegexs As Regex = regexEnums(RegexExp, regexOption)
				' The returned Match is the first one. Success is False when nothing matched, and
				' later matches are reached through NextMatch.
				Dim objMatch As Match = rRegexs.Match(m_TextToParse)
				bError = False
				Return objMatch
			Catch ex As Exception
				Throw New Exception("Ошибка в процедуре GetMatchGroups  - " & vbNewLine & _
										"Данные в момент аварийного завершения sRegex= " & RegexExp & " " & vbNewLine & _
										"Точные данные об ошибке находятся ниже" & vbNewLine & _
										ErrorDetails(ex))
			End Try

		End Function

		''' <summary>
		''' Получаем коллекцию матчей согласно регулярного выражения
		''' </summary>
		''' <param name="RegexExp">регулярное выражение согласно которого патерн преобразуется</param>
		''' <returns>Объект MatchCollection</returns>
		''' <remarks>Обычно необходим при обработке выражения согласно указанного RegexExp, например SplitTo
		''' или тестового с несколькими строками VIN номеров и т.п. Регулярное выражение должно учитывать все 
		''' совпадения.</remarks>
		Public Function GetMatchCollection(ByVal RegexExp As String, _
						 Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC) _
						 As MatchCollection

			Try
				Dim rRegexs As Regex = regexEnums(RegexExp, regexOption)
				Return rRegexs.Matches(m_TextToParse)
			Catch ex As Exception
				Throw New Exception("Ошибка в FindReplace.GetMatchCollection (Получить MatchCollection совпадших с образцом)" & _
									vbNewLine & "данные в момент ошибки" & vbNewLine & _
									"RegexExp(Образец - регулярное выражение) = " & RegexExp.ToString & vbNewLine & _
									"regexOption(Опции regex выражения) = " & regexOption.ToString & _
								   vbNewLine & vbNewLine & vbNewLine & _
								   ErrorDetails(ex))
			End Try
		End Function


		''' <summary>
		''' Извлекает из объекта Match обьекты Groups(группа)
		''' </summary>
		''' <param name="myMatch">Объект в котором производится поиск</param>
		''' <param name="myMatchNumber">Номер Match,в котором есть необходимая информация</param>
		''' <returns>Массив строк групп получаем из него такой информации</returns>
		''' <remarks>Работает нормально, но не оптимизированая многократная запись в массивах</remarks>
		Public Function GetMatchGroups(ByVal myMatch As Match, ByVal myMatchNumber As Short) As String()
			Dim i As Integer
			' If the requested match does not exist, the single-element array with Nothing is
			' returned.
			Dim arr(0) As String
			Dim iC As Integer = 0
			Dim g As Group
			Try
				Do While myMatch.Success
					iC += 1
					' myMatchNumber is zero-based: 0 takes the groups of the first match, and 2
					' the groups of the third.
					If iC > myMatchNumber + 1 Then Exit Do
					If iC = myMatchNumber + 1 Then
						For i = 1 To myMatch.Groups.Count
							g = myMatch.Groups.Item(i)
							If g.Value <> "" Then
								' An empty group is skipped but keeps its index, so a gap stays
								' Nothing. For example, groups "a", "", "c" give {"a", Nothing,
								' "c"}. The array length is set by the last non-empty group.
								ReDim Preserve arr(i - 1)
								arr(i - 1) = g.Value
							End If
						Next
					End If
					myMatch = myMatch.NextMatch
				Loop
				Return arr
			Catch ex As Exception
				Throw New Exception(ErrorDetails(ex))
			End Try
		End Function

		''' <summary>
		''' Извлечение Group по связанным с ними номерам
		''' </summary>
		''' <param name="myMatch">Объект из которого извлекаются группы</param>
		''' <param name="grouphNumber">Номер группы - GroupNumber, извлекаемый из myMatch</param>
		''' <returns>массив совпадений для группы</returns>
		''' <remarks>возвращает массив совпадений из данных по номеру группы</remarks>
		Public Function GetGroupsByNumber(ByVal myMatch As Match, ByVal grouphNumber As Short) As String()
			Dim sInfo(0) As String

			Dim objGroup As Group

			Dim nC As Integer = 0
			Try
				' Collects this group from myMatch and from every later match, skipping empty
				' values.
				Do While myMatch.Success
					objGroup = myMatch.Groups(grouphNumber)
					If objGroup.Value IsNot Nothing AndAlso objGroup.Value <> "" Then
						sInfo(nC) = objGroup.Value
						nC += 1
						' The array is kept one slot ahead of the count.
						ReDim Preserve sInfo(nC)
					End If
					myMatch = myMatch.NextMatch
				Loop
				' The spare slot is trimmed. If nothing was collected, nC is 0 and an empty array
				' is returned.
				ReDim Preserve sInfo(nC - 1s)
				Return sInfo
			Catch ex As Exception
                Throw New Exception("Ошибка в FindReplace.GetGroupsByNumber (Из объекта Match выделяю группы совпадений.)" & _
                                    vbNewLine & "данные в момент ошибки" & vbNewLine & _
                                    "myMatch(Объект match в котором производится поиск групп) = " & myMatch.ToString & vbNewLine & _
                                    "grouphNumber(Номер group, который извлекаются) = " & grouphNumber.ToString & vbNewLine & vbNewLine & ErrorDetails(ex))
            End Try
		End Function

        ''' <summary>
        ''' Получаю массив файлов, делаю в них замены согласно REGEX.
        ''' </summary>
        ''' <param name="fileList">Список файлов >=1, каждый файл сохраняется со своими заменами</param>
        ''' <param name="expressions">Массив пар Regex#regexOption#замена</param>
        ''' <param name="separator">Разделитель значений в выражении expression</param>
        Public Function RegexFolderReplacement(ByVal fileList() As String, ByVal expressions() As String, Optional ByVal separator As String = "#") As Boolean
            Dim BReplaced As Boolean
            Dim i, j As Short
            Dim fileText As String = ""
            Try
                For i = 0s To CType(fileList.GetUpperBound(0s), Short)
                    Dim fileName As String = fileList(i)
                    fileText = FilesAndDir.FileToString(fileName, "", "")
                    Dim fileReplaced As Boolean = False
                    For j = 0s To CType(expressions.GetUpperBound(0s), Short)
                        Dim ar() As String = expressions(j).Split(CChar(separator))
                        Me.TextToParse = fileText
                        ' An empty pattern field, or a pattern starting with "#", marks the rule
                        ' as skipped, which lets rule lists carry comment lines.
                        If ar(0s).Length > 0s And ar(0s).IndexOf("#") <> 0s Then
                            'функция
                            ar(2s) = ar(2s).Replace("\r", vbCr)
                            ' The two-character sequences \r and \n in the replacement field
                            ' become real CR and LF characters.
                            ar(2s) = ar(2s).Replace("\n", vbLf)
                            ' The options field is converted straight to the enum, so it must be a
                            ' number such as "67" rather than a name. A non-numeric field throws,
                            ' and the Catch below wraps that error.
                            Dim tmp As String = Me.Replace(ar(0s), ar(2s), , CType(ar(1s), regexExpOptions))
                            ' Replace returns "" when nothing matches, so an empty result means
                            ' "no change" and the previous text is kept. Rules run in order, each
                            ' on the output of the one before.
                            If tmp.Length > 0 Then
                                fileText = tmp
                                fileReplaced = True
                                BReplaced = True
                            End If
                        End If
                    Next j
                    ' Each file is written once, after all rules, and only if at least one rule
                    ' changed its text.
                    'записываем файл один раз
                    If fileReplaced Then FilesAndDir.WriteFile(fileName, fileText, "")
                Next i
                If BReplaced Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw New Exception("Ошибка в FindReplace.RegexFolderReplacement (Получаю массив файлов, делаю в них замены согласно REGEX.)" & _
                                    vbNewLine & "данные в момент ошибки" & vbNewLine & _
                                    "fileList(Список файлов >=1) = " & fileList.ToString & vbNewLine & _
                                    "expressions(Массив пар Regex#regexOption#замена) = " & expressions.ToString & vbNewLine & _
                                    "separator(Разделитель значений в выражении expression) = " & separator.ToString & vbNewLine & vbNewLine & _
                                    ErrorDetails(ex))
            End Try
        End Function

        ''' <summary>
        ''' Получаю строку, делаю в ний замены согласно REGEX.
        ''' </summary>
        ''' <param name="input">Строка для замены, согласно regex выражению</param>
        ''' <param name="expressions">Массив пар Regex#regexOption#замена</param>
        ''' <param name="separator">Разделитель значений в выражении expression</param>
        ''' <returns>строка после изменения с помощью regex выражений, если нет изменений - string input</returns>
        Public Function RegexsStringReplacement(ByVal input As String, ByVal expressions() As String, Optional ByVal separator As String = "#") As String
            Try
                Dim i As Short
                For i = 0s To CType(expressions.GetUpperBound(0s), Short)
                    'каждый массив загоняем в regex и получаем строку
                    Dim sR() As String = {""}
                    sR = Helper.Strings.Split(expressions(i), separator, sR, -1s, "")
                    If sR IsNot Nothing AndAlso sR(0s).Length > 0s AndAlso sR(0s).IndexOf("#") <> 0s Then
                        ' Each rule is run on this instance, so TextToParse is left holding the
                        ' input of the last rule applied.
                        Me.TextToParse = input
                        Dim tmp As String = Me.Replace(sR(0s), sR(2s), , CType(sR(1s), regexExpOptions))
                        If tmp.Length > 0 Then
                            'делаем замену
                            input = tmp
                        End If

                    End If
                Next i
                ' If no rule matched, the input comes back unchanged.
                Return input
            Catch ex As Exception
                Throw New Exception("Ошибка в FindReplace.RegexsStringReplacement (Получаю строку, делаю в ний замены согласно REGEX.)" & _
                                     vbNewLine & "данные в момент ошибки" & vbNewLine & _
                                     "input(Строка для замены, согласно regex выражению) = " & input.ToString & vbNewLine & _
                                     "expressions(Массив пар Regex#regexOption#замена) = " & expressions.ToString & vbNewLine & _
                                     "separator(Разделитель значений в выражении expression) = " & separator.ToString & vbNewLine & vbNewLine & _
                                     ErrorDetails(ex))
            End Try
        End Function

		''' <summary>
		''' Конвертирует строку согласно массива правил (на вход подается регексп выражение, регексп опции, замена строки)
		''' </summary>
		''' <param name="input">строка, которую конвертируем</param>
		''' <param name="arrRegex">Массив регулярных выражений которые попарно задаются:
		''' 1 как сам рег. выражение, 2 как строка по которой замненяем, 3 как RegexOption рег. выражения:
		''' например "myClass$=></a>#$1></\><(?&lt;Item>[\d]{3,})#RegexOptions.None" ->
		''' myClass=99></a> заменяется на myClass=99></\></a>
		''' </param>
		''' <param name="separator">Разделитель, который разделяет выражения - по умолчанию "#"</param>
		''' <returns>Строку согласно выражениям, элементом входных данных являются значения разделенные разделителем в каждой строке
		''' массива выражений</returns>
		Public Shared Function RegexReplacement(ByVal input As String, _
												ByVal arrRegex() As String, _
                                                Optional ByVal separator As String = "#") As String
            Dim r As Regex = Nothing
            Try
                If arrRegex IsNot Nothing Then
                    For i As Integer = 0 To arrRegex.Length - 1
                        ' This method expects the order pattern, replacement, options.
                        ' RegexFolderReplacement and RegexsStringReplacement expect pattern,
                        ' options, replacement. CChar also uses only the first character of
                        ' separator.
                        Dim arrtmp() As String = arrRegex(i).Split(CChar(separator))
                        ' Entries that do not split into exactly three fields, or have an empty
                        ' pattern, are skipped without error. This means neither the pattern nor
                        ' the replacement may contain the separator character.
                        If arrtmp.Length = 3 AndAlso arrtmp(0).Length >= 1 Then
                            'есть выражение + строка на которое меняем в первом случае, в остальных 2-х - только то, что меняется
                            'создание объекта
                            r = New Regex(arrtmp(0), CType(FindReplace.GetRegexOptionsNumber(arrtmp(2)), RegexOptions))
                            'работаем с объектом
                            input = r.Replace(input, arrtmp(1))
                        End If
                    Next i
                End If
                Return input
            Catch ex As Exception
                Throw New Exception("Error in в FindReplace.RegexReplacement" & _
                                    vbNewLine & "details :" & vbNewLine & _
                                    "input = " & input.ToString & vbNewLine & _
                                    "arrRegex(" & vbNewLine & _
                                    "separator = " & separator.ToString & vbNewLine & _
                                    vbNewLine & ErrorDetails(ex))
            Finally
                If r IsNot Nothing Then r = Nothing
            End Try
        End Function

		''' <summary>
		''' Переменная тесто-сущ рег. выражений
		''' </summary>
		Public Enum regexExpOptions
			''' <summary>
			''' CMSWC - RegexOptions.IgnoreCase 
			''' RegexOptions.Multiline 
			''' RegexOptions.Compiled 
			''' RegexOptions.Singleline 
			''' RegexOptions.IgnorePatternWhitespace 
			''' </summary>
			CMSWC = 67

			''' <summary>
			''' CMWC - RegexOptions.IgnoreCase + RegexOptions.Multiline +  RegexOptions.Compiled + RegexOptions.IgnorePatternWhitespace
			''' </summary>
			CMWC = 63

			''' <summary>
			''' "CSWC"-RegexOptions.IgnoreCase + RegexOptions.Compiled + RegexOptions.Singleline + RegexOptions.IgnorePatternWhitespace
			''' </summary>
			CSWC = 65

			''' <summary>
			''' "CWC"-RegexOptions.IgnoreCase + RegexOptions.Compiled + RegexOptions.IgnorePatternWhitespace
			''' </summary>
			CWC = 61

			''' <summary>
			''' WC - RegexOptions.Compiled + RegexOptions.IgnorePatternWhitespace
			''' </summary>
			WC = 60
		End Enum

		''' <summary>
		''' Возвращаю объект REGEX  с опциями в зависимости от ENUM.
		''' </summary>
		''' <param name="regexExp">Строка рег. выражения</param>
		''' <param name="regexOption">Номер enums выбирает одну из следующих опций:
        ''' RegexOptions.IgnoreCase+
        ''' RegexOptions.Multiline+
        ''' RegexOptions.Compiled+
        ''' RegexOptions.Singleline+
        ''' RegexOptions.IgnorePatternWhitespace,
        ''' regCMSWC = 67,
        ''' regCMWC = 63,
        ''' regCSWC = 65,
        ''' regCWC = 61,
        ''' regWC = 60
		''' </param>
		''' <returns>Возвращает объект regex в зависимости от выбраного enums</returns>
		''' <remarks>По умолчанию 67</remarks>
		Private Function regexEnums(ByVal regexExp As String, ByVal regexOption As regexExpOptions) As Regex
			Try
				' Every call builds and compiles a new Regex; nothing is cached between calls.
				Dim r As New Regex(regexExp, RegexOptions.IgnorePatternWhitespace Or _
											RegexOptions.IgnoreCase Or _
											RegexOptions.Multiline Or _
											RegexOptions.Compiled Or _
											RegexOptions.Singleline)
				' The enum numbers are only labels. The flags actually used are chosen here, and
				' any value without its own Case keeps the five-flag Regex built above. That
				' includes CMSWC and any number cast from a rule string.
				Select Case regexOption
					Case regexExpOptions.CMWC
						r = New Regex(regexExp, RegexOptions.IgnorePatternWhitespace Or _
												RegexOptions.IgnoreCase Or _
												RegexOptions.Multiline Or _
												RegexOptions.Compiled)
					Case regexExpOptions.CSWC
						r = New Regex(regexExp, RegexOptions.IgnorePatternWhitespace Or RegexOptions.IgnoreCase Or _
												RegexOptions.Compiled Or _
												RegexOptions.Singleline)
					Case regexExpOptions.CWC

						r = New Regex(regexExp, RegexOptions.IgnorePatternWhitespace Or _
												RegexOptions.IgnoreCase Or _
												RegexOptions.Compiled)
					Case regexExpOptions.WC
						r = New Regex(regexExp, RegexOptions.IgnorePatternWhitespace Or _
												RegexOptions.Compiled)
				End Select
				Return r
			Catch ex As Exception
				Throw New Exception("Ошибка в regexEnums (Возвращаю объект REGEX  с опциями в зависимости от ENUM.)" & _
									vbNewLine & "данные в момент ошибки" & vbNewLine & _
									"regexExp(Образец для поиска) = " & regexExp.ToString & vbNewLine & _
									"regexOption(Опции Regex обработки = Enum) = " & regexOption.ToString & vbNewLine & vbNewLine & vbNewLine & _
									ErrorDetails(ex))
			End Try
		End Function

		''' <summary>
		''' Переменные нужны, чтобы определить, какое по номеру найденное в строке выражение
		''' нужно получить (несколько раз может встречаться некоторая информация):
		'''  любое, первое, последнее
		''' </summary>
		Public Enum numberMatch
			''' <summary>
			''' Первая по счету совпадение
			''' </summary>
			First = 0

			''' <summary>
			''' Последняя по счету совпадение
			''' </summary>
			Last = -1

		End Enum
		''' <summary>
		''' Возвращаю единственное совпадение с образцом
		''' </summary>
		''' <param name="regex">Образец - регулярное выражение</param>
		''' <param name="number">Какое по номеру совпадение вернуть (последнее - last, первое - first)</param>
		''' <param name="regexOption">Description missing</param>
		''' <returns>Возвращает совпадение в виде одной строки, если иное - String.Empty</returns>
		Public Function GetOneMatchByNumber(ByVal regex As String, _
											ByVal number As numberMatch, _
											Optional ByVal regexOption As regexExpOptions = regexExpOptions.CMSWC) _
										   As String
			' An empty pattern returns the whole text, and this check comes before the empty-text
			' check.
			If regex Is Nothing OrElse regex = "" Then
				Return TextToParse
			End If
			If Me.TextToParse Is Nothing Or Me.TextToParse = "" _
			  Then Return ""
			Dim matchList As New ArrayList
			Try
				' The error flag is passed as a literal, so a pattern error is lost here. The
				' message entry from GetMatchArrayList is then returned as the first or last
				' match.
				matchList = GetMatchArrayList(regex, False, regexOption)
				If matchList Is Nothing OrElse matchList.Count = 0 Then
					Return ""
				End If
				Select Case number
					Case numberMatch.First
						Return CStr(matchList.Item(0))
					Case numberMatch.Last
						Return CStr(matchList.Item(matchList.Count - 1))
					' Only First and Last are handled; any other number returns "".
					Case Else
						Return ""
				End Select
			Catch ex As Exception
                Throw New Exception("Ошибка в FindReplace.GetMatchByNumber (Возвращаю единственное совпадение с образцом)" & _
                                    vbNewLine & "данные в момент ошибки" & vbNewLine & _
                                    "regex(Образец - регулярное выражение) = " & regex.ToString & vbNewLine & _
                                    "number(Какое по номеру совпадение вернуть) = " & number.ToString & vbNewLine & _
                                    "regexOption(Description missing) = " & regexOption.ToString & vbNewLine & vbNewLine & _
                                    vbNewLine & ErrorDetails(ex))
            Finally
                matchList = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Получение значения RegexOptions в виде числа (хранится в целочисленной переменной, каждое значение - бит)
        ''' </summary>
        ''' <param name="input">строковое выражение RegexOptions (CultureInvariant, RegexOptions.ECMAScript,Singleline или 
        ''' Singleline + IgnoreCase + Multiline, но не Multiline + Singleline)</param>
        ''' <returns>Целочисленную переменную, хранящуюся в байтах которой закодированы значения Regex Options
        ''' Обратный метод GetRegexOptions(входная пер. imput ), 
        ''' если ошибка, то 0</returns>
        Public Shared Function GetRegexOptionsNumber(ByVal input As String) As Integer
            ' Empty input means RegexOptions.None.
            If input Is Nothing OrElse input = "" Then Return 0
            ' Input is a comma-separated list of option names, with or without the "RegexOptions."
            ' prefix. Each name is trimmed.
            Dim arrExp() As String = input.Split(","c)
            Try
                Dim i As Integer
                Dim tmp As String
                Dim nOut As UInt16
                Dim nVal As UInt16
                For i = 0 To arrExp.Length - 1
                    tmp = arrExp(i).Trim
                    Select Case tmp
                        Case "RegexOptions.CultureInvariant", "CultureInvariant"
                            nVal = CType(RegexOptions.CultureInvariant, UInt16)
                        Case "RegexOptions.ECMAScript", "ECMAScript"
                            nVal = CType(RegexOptions.ECMAScript, UInt16)
                        Case "RegexOptions.ExplicitCapture", "ExplicitCapture"
                            nVal = CType(RegexOptions.ExplicitCapture, UInt16)
                        Case "RegexOptions.IgnoreCase", "IgnoreCase"
                            nVal = CType(RegexOptions.IgnoreCase, UInt16)
                        Case "RegexOptions.IgnorePatternWhitespace", "IgnorePatternWhitespace"
                            nVal = CType(RegexOptions.IgnorePatternWhitespace, UInt16)
                        Case "RegexOptions.Multiline", "Multiline"
                            nVal = CType(RegexOptions.Multiline, UInt16)
                        Case "RegexOptions.Singleline", "Singleline"
                            nVal = CType(RegexOptions.Singleline, UInt16)
                        Case "RegexOptions.RightToLeft", "RightToLeft"
                            nVal = CType(RegexOptions.RightToLeft, UInt16)
                        Case "RegexOptions.Compiled", "Compiled"
                            nVal = CType(RegexOptions.Compiled, UInt16)
                        Case "RegexOptions.None", "None"
                            nVal = CType(RegexOptions.None, UInt16)
                    End Select
                    ' Flags are combined with Or. For example, "IgnoreCase, Multiline" gives 1 Or
                    ' 2 = 3, and "Singleline, IgnoreCase" gives 16 Or 1 = 17.
                    nOut = nOut Or nVal
                Next i
                Return nOut
            Catch ex As Exception
                Dim sMName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
                Throw New Exception("Error In " & sMName & " " & vbNewLine & "ErrorDetails " & vbNewLine & _
                                    "input = " & input.ToString & vbNewLine & _
                                    ErrorDetails(ex))
            End Try
        End Function


    End Class

End Namespace
