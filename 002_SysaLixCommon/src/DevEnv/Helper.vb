Namespace DevEnv

  ''' <summary>
  ''' Инструментарий помощника программиста.
  ''' Данный класс содержит много полезных механизмов по работе с текстом,
  ''' в нашем случаи с исходным текстом на VS .NET
  ''' </summary>
  Public Class Helper

    ''' <summary>
    ''' Виды языковых конструкций.
    ''' </summary>
    Private Enum LanguageType
      ''' <summary>
      ''' The numeric values matter. GetProcedureName stores them in a String, so ltFunction reaches
      ''' callers as "0". GetProcedureComments and ProcedureInfo.ProcedureType compare or keep that
      ''' text, so renumbering changes what they see.
      ''' </summary>
      ltFunction = 0
      ltProperty = 1
      ltVariable = 2
      ltEnum = 3
      ltClass = 4
      ltNameSpace = 5
    End Enum

    ''' <summary>
    ''' Сведения о выбранной процедуре
    ''' </summary>
    Public Structure ProcedureInfo
      Public RootNameSpace As String
      Public ClassNameSpace As String
      Public ClassName As String
      Public ClassNameSpaceFull As String
      Public ProcedureName As String
      ''' <summary>
      ''' Parameter names joined by ", ", as returned by GetVariables.
      ''' </summary>
      Public VariablesList As String
      ''' <summary>
      ''' Holds the text built by GetVariablesFromComments from the param tags, not a plain list of
      ''' names.
      ''' </summary>
      Public VariablesList1 As String
      ''' <summary>
      ''' Parameter names from the declaration, sorted by GetAllProcedureInfo; Nothing when the
      ''' declaration has none.
      ''' </summary>
      Public VariablesArray As ArrayList
      Public Summary As String
      Public SummaryFirstLine As String
      Public Remarks As String
      Public ProcedureComment As String
      Public ProcedureRegion As String
      ''' <summary>
      ''' Holds the LanguageType value as numeric text.
      ''' </summary>
      Public ProcedureType As String
      ''' <summary>
      ''' Defaults to False and is set True only when the param tags and the declared parameters
      ''' match one to one.
      ''' </summary>
      Public IsCommentValid As Boolean
      Public ShortName As String
      Public ActionName As String
      ''' <summary>
      ''' The name begins with a Cyrillic letter. It is set to the part of the procedure name before
      ''' the first underscore, unless the name contains _Load.
      ''' </summary>
      Public СontrolName As String
    End Structure

    ''' <summary>
    ''' для микрософетовских комментариев начало
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentHeader As String = "''' -----------------------------------------------------------------------*"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentSummary As String = "''' <summary> Summary_missing </summary>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentSummaryEnum As String = "''' <summary> Summary_Enum </summary>" & vbCrLf & "''' <summary> Для_каждого_элемента_Enum,_точно_над_ним </summary>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentParam As String = "''' <param name='</PARAM/>'> Description_missing </param>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentReturn As String = "''' <returns> </returns>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentRemarks As String = "''' <remarks> </remarks>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentDeveloper As String = "''' <devdoc> Cool_internal_stuff!</devdoc>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentFile As String = "''' <copyright file='fileName.vb' company='Domain'>" & vbCrLf & _
                              "''' Copyright (c) Domain Corporation. All rights reserved." & vbCrLf & _
                              "''' </copyright>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentRemarksClass As String = "''' <remarks>" & vbCrLf & _
                              "''' <para>Author: jdoe@domain.example</para>" & vbCrLf & _
                              "''' </remarks>"
    ''' <summary>
    ''' для микрософетовских комментариев
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CommentHistory As String = "''' <history></HISTORY/></history>"
    ''' <summary>
    ''' для микрософетовских комментариев конец
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ClassName As String = "^.*?(?:Public|Private|Protected|Friend|Protected\sFriend)\s(?:|Shadows.|MustInherit.|NotInheritable.)Class\s(.*)|^.*?(Public|Friend)\sModule\s.*"
    ''' <summary>
    ''' Имя самого ближнего namespace к классу
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ClassNameSpace As String = "^namespace\s(.*?)$"
    ''' <summary> Имя процедуры </summary>
    Public Const ProcedureName As String = "(Public|Private|Protected|Friend|Protected\sFriend)\s.*?(Function\s|Sub\s)([^(]*)|Sub\sNew.*?"
    ''' <summary> Имя процедуры </summary>
    Public Const BeginProcedure As String = "(Public|Private|Protected|Friend|Protected\sFriend)\s(Overloads\s|Overrides\s|Overridable\s|NotOverridable\s|MustOverride\s|Shadows\s|Shared\s|)(Function\s|Sub\s)"
    ''' <summary> Имя Property </summary>
    Public Const PropertyName As String = "\sProperty\s.[^(]*"
    ''' <summary> Правльный блок Remarks для комментария /remarks должен стоять со вторым /, иначес vistual studio выдаёт ошибку  </summary>
    Public Const Remarks As String = "<remarks.*?/remarks>.*?"
    ''' <summary> Блок summary в комментарии процедуры  </summary>
    Public Const Summary As String = "<summary>.*?</summary>"
    ''' <summary> Шаблон для проверки наличия начала области кода Region</summary>
    Public Const Region As String = "#Region ProcedureName (_)" & vbCrLf & "        ''' -------------------------------------------------------------------"
    ''' <summary> Используется для поиска enumeration </summary>
    Public Const Enums As String = "\s(Public|Private|Protected|Friend|Protected\sFriend)\s\w*Enum.*$"
    ''' <summary> Используется для вычленения параметров из комментария параметров </summary>
    Public Const Params As String = "'.*?=[""'](.*?)[""']>(.*?)</param>"
    ''' <summary> Используется для поиска описания процедуры до слова Function или Sub </summary>
    Public Const ProcedureComment As String = "<summary>.*?\s(Function\s.*?(As\s.*?|)\).As\s.*?[^_]\r|Sub\s.*?\))"

#Region "CreateTests.vb"
    ''' <summary>
    ''' Структура содержит тестирующий метод
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure testMethods
      ''' -------------------------------------------------------------------
      ''' <summary>
      ''' Имя процедуры для которой строим тест
      ''' </summary>
      ''' -------------------------------------------------------------------
      Dim methodName As String
      ''' -------------------------------------------------------------------
      ''' <summary>
      ''' Текст процедуры для тестирования заданной процедуры в methodName
      ''' </summary>
      ''' -------------------------------------------------------------------
      Dim methodTest As String
    End Structure

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Все тери массива testMethods
    ''' </summary>
    ''' <param name="input">Исходный текст программы на VB.NET</param>
    ''' <returns>массив testMethods</returns>
    ''' <remarks>
    ''' <para>Пример: </para>
    ''' <para>  Теперь нам необходимо получить тесты для заданного текста на VB.NET</para>
    ''' <para>  dim a as new arraylist</para>
    ''' <para>  dim input as string = filestotring(fullPath, projectPath, fileName)</para>
    ''' <para>  a = Helper.GetTestsProcedures(input)</para>
    ''' </remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function GetTestsProcedures(ByVal input As String, _
      Optional ByVal setUp As String = "#Region ""Инициализация теста. Поместите код здесь чтобы инициализировать""" & vbCrLf & _
        "    '' тестируемые объекты для всех методов" & vbCrLf & _
        "    <SetUp()> Public Sub SetUpTest()" & vbCrLf & _
        "        'Инициализация вашего объекта, то то что необходимо тестировать" & vbCrLf & _
        "        chm = New SoftHelp.HtmlHelp.HelpWare(projectPath, projectName, defaultTopic, _" & vbCrLf & _
        "               defaultTopic, title, langId, filter, startPages)" & vbCrLf & _
        "        Console.WriteLine(vbCrLf & ""SetUp() старт начало процедуры, инициализация объекта"")" & vbCrLf & _
        "    End Sub" & vbCrLf & _
        "#End Region", _
      Optional ByVal tearDown As String = "#Region ""TearDown """ & vbCrLf & _
        "    ''' Деинициализация теста. Поместите код здесь чтобы деинициализировать" & vbCrLf & _
        "    ''' тестируемые объекты для всех методов." & vbCrLf & _
        "    <TearDown()> Public Sub TearDownTest()" & vbCrLf & _
        "        chm = Nothing" & vbCrLf & _
        "        Console.WriteLine(""TearDown() завершение процедуры, освобождение ресурсов"" & vbCrLf)" & vbCrLf & _
        "        Console.WriteLine(""-----------------------------------------------------"" & vbCrLf)" & vbCrLf & _
        "    End Sub" & vbCrLf & _
        "#End Region") As ArrayList
      ' ArrayList.Add boxes a copy of the structure, so reusing this one variable for every entry
      ' leaves earlier entries unchanged.
      Dim testMethod As testMethods
      Dim arrTests As New ArrayList
      Dim procName As String
      With New RegexExp.FindReplace(input)
        Try

          'ИЩЕМ Namespace верхнего уровня неймспейс файла
          Dim classNameSpaceFirst As String = .GetOneMatch("^Namespace\s\w*", False, RegexExp.FindReplace.regexExpOptions.CMSWC)
          ' The namespace pattern stops at the first non-word character, so for "Namespace
          ' SysaLix.Common.DevEnv" only SysaLix remains.
          classNameSpaceFirst = classNameSpaceFirst.Replace("Namespace", "").Trim

          'ИЩЕМ  Namespace нижнего уровня неймспейс класса
          Dim classNameSpaceLast As String = .GetOneMatch("\n\s+Public\sClass\s\w*", False, RegexExp.FindReplace.regexExpOptions.CMSWC)
          ' Only the first class declared Public at the start of a line is found. Removing "Public
          ' " and "Class " leaves its name, and Trim drops the line break and indent that the
          ' pattern includes.
          classNameSpaceLast = classNameSpaceLast.Replace("Public ", "").Trim
          classNameSpaceLast = classNameSpaceLast.Replace("Class ", "").Trim

          'Объявляем объект тестирования
          Dim testsObject As String
          ' Example: for this file the two parts give "myObject = New SysaLix.Helper".
          testsObject = "myObject = New " & classNameSpaceFirst & "." & classNameSpaceLast

          'Добавляем начальную процедуру запуска тестов SetUp
          testMethod.methodName = "SetUp"
          ' Only a setUp text that contains the token classNameSpace gets this line. The default
          ' text has no such token and is added unchanged.
          testMethod.methodTest = setUp.Replace("classNameSpace", testsObject)
          ' GetMissingTests appends "Test" to methodName and looks for a declared procedure of
          ' that name. So SetUp and TearDown pair with SetUpTest and TearDownTest in these
          ' templates, and renaming either side makes them be reported as missing.
          arrTests.Add(testMethod)

          'Добавляем конечную процедуру запуска тестов TearDown
          testMethod.methodName = "TearDown"
          testMethod.methodTest = tearDown
          arrTests.Add(testMethod)

          ' Находим все процедуры заданного класса, для каждой будем строить тесты
          Dim arrListOfProcedures As ArrayList
          ' Each match runs from a <summary> tag to the end of a Sub or Function declaration, so a
          ' procedure without a summary block gets no test.
          arrListOfProcedures = .GetMatchArrayList(ProcedureComment, False, RegexExp.FindReplace.regexExpOptions.CMSWC, False)

          'строим тесты для каждой процедуры начало
          For i As Int16 = 0 To arrListOfProcedures.Count - 1
            procName = GetProcedureName(arrListOfProcedures(i), "")
            ' Constructors, and matches whose name could not be read, get no test.
            If (procName <> "New") AndAlso (procName <> "") Then
              testMethod.methodName = procName

              'drop comments before current methodTest
              ' A match begins at the first <summary> after the previous match, which can belong to
              ' a member above the procedure. Only the text from its last <summary> line onward is
              ' kept, so the test gets the procedure's own description.
              arrListOfProcedures(i) = GetLastSubstring(arrListOfProcedures(i), "<summary>", vbCrLf)
              'строим тесты для  текущей процедуры
              testMethod.methodTest = CreateProcedureTest(arrListOfProcedures(i))

              ' The longer pattern must be replaced first. Otherwise the next Replace would turn
              ' it into "'         '" and leave two apostrophes on the line.
              testMethod.methodTest = testMethod.methodTest.Replace("'''         '", "'")
              ' The remaining doc markers become single apostrophes, so the copied declaration and
              ' summary become plain commented lines in the test file.
              testMethod.methodTest = testMethod.methodTest.Replace("'''", "'")
              arrTests.Add(testMethod)
            End If
          Next
          'строим тесты для каждой процедуры конец
          arrListOfProcedures = Nothing

          ' The list always starts with SetUp and TearDown, followed by one entry per procedure in
          ' source order.
          GetTestsProcedures = arrTests

        Catch ex As Exception
          ' Every failure is rethrown as a plain Exception carrying the whole input and the
          ' details of the cause, so callers cannot catch by the original exception type.
          Throw New Exception("Ошибка в CreateTests.GetProcedure (Получаю текст программы, для которого необходимо построить тесты.)" & vbCrLf & _
                              "данные в момент ошибки" & vbCrLf & _
                              "input(Исходный текст программы на VB.NET) = " & input.ToString & vbCrLf & _
                              vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
      End With
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Построение теста по существующей процедуре.
    ''' </summary>
    ''' <param name="input">Строка описания процедуры и объявление самой процедуры</param>
    ''' <returns>возвращаем текст теста</returns>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function CreateProcedureTest(ByVal input As String) As String
      Dim retVar As String = input
      Try

        ''  REGION test `ProcedureName` BEGIN
        Dim procDescription As String = GetProcedureDescription(input)   'комментарий тестируемой процедуры
        ' CType(vbCrLf, Char) keeps only the first character, so the split is on vbCr alone. The
        ' line feed would start the next piece, but only piece 0 is kept. Example: "Builds a test"
        ' & vbCrLf & "more" gives "Builds a test".
        procDescription = procDescription.Split(CType(vbCrLf, Char))(0)  'берём только первую строку
        ' GetVariables takes input ByRef and overwrites it with the generated "'Dim name As Type =
        ' Nothing" lines, or with an empty string when no parameter is found. From here on, input
        ' no longer holds the procedure text, and variables holds the parameter names joined by ",
        ' ".
        Dim variables As String = GetVariables(input, Nothing)    'переменные
        ' The test body is therefore the commented Dim lines for the parameters, not the procedure
        ' itself.
        Dim body As String = input 'тело теста
        ' retVar still holds the untouched procedure text, which is why the name is read from it
        ' and not from input.
        Dim procName As String = GetProcedureName(retVar)    ' имя тестируемой процедуры
        Dim procedureTest As String = "" & _
            "'<Test()> Public Sub " & procName & "Test()" & vbCrLf & _
            "'Console.WriteLine(vbTab & """ & procName & "Test - Начало - " & procDescription & """)" & vbCrLf & _
                                body & vbCrLf & _
            "'Assert.AreEqual(" & procName & "(" & variables & "), Ваш Объект)" & vbCrLf & _
                "    'Console.WriteLine(vbTab & """ & procName & " - 1 точка пройдена"")" & _
                Environment.NewLine & "    'Console.WriteLine(vbTab & """ & procName & " - 2 точка пройдена"")" & _
                Environment.NewLine & "    'Console.WriteLine(vbTab & """ & procName & " - 3 точка пройдена"")" & _
                Environment.NewLine & "    'Console.WriteLine(vbTab & """ & procName & " - Конец "")" & vbCrLf & _
                "'End Sub" & vbCrLf & _
                "#End Region"

        ' Комментируем процедуру
        Dim arrInput() As String = SysaLix.Common.Helper.Strings.StringToArray(retVar, vbCrLf, "")

        retVar = ""
        For i As Int16 = 0 To arrInput.GetUpperBound(0)
          ' Every line without "'''" gets the prefix, which turns the declaration into a comment
          ' so the copy does not compile as a second procedure inside the test file. Lines that
          ' already hold "'''" are left as they are.
          If arrInput(i).IndexOf("'''") = -1 Then arrInput(i) = "''' " & arrInput(i)
          retVar &= arrInput(i) & vbCrLf
        Next
        ' The region opened here is closed by the "#End Region" at the end of procedureTest. Its
        ' title carries the summary of the commented copy.
        retVar = "#Region """ & procName & "Test " & GetProcedureDescription(retVar) & """" & vbCrLf & retVar & procedureTest

      Catch ex As Exception

        Throw New Exception("Ошибка в CreateProcedureTest (По входному тексту процедуры строю процедуру тестирования)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                             "input(Строка описания процедуры и объявление самой процедуры) = " & input.ToString & vbCrLf & _
                            vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
      Return retVar
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получить переменные из описания процедуры.
    ''' </summary>
    ''' <param name="input">Исходный текст программы на VB.NET</param>
    ''' <param name="variables">[out, optional] Коллекция с переменными процедуры</param>
    ''' <returns>сами переменные</returns>
    ''' <remarks>
    ''' <para>Например: </para>
    ''' <para>intput =>  "Shared Function CreateProcedureTest(ByVal input As String, optional variables AS String = ) As String'Возвращает текст теста bla bla bla For Me bla bla bla" & vbCrLf & "                                                            ByVal input1 As " & vbCrLf & "                                                            "</para>
    ''' <para>output = " input As String, input1  As "</para>
    ''' 
    ''' </remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function GetVariables(ByRef input As String, Optional ByRef variables As ArrayList = Nothing) As String

      ' input must contain "(", otherwise Substring(-1) throws. That happens before the Try, so
      ' the error is not wrapped. Because input is ByRef, the caller's string is already cut to
      ' start at "(".
      Dim startIndex As Integer
      startIndex = input.IndexOf("(")
      input = input.Substring(startIndex)

      Dim retVar As String = ""

      With New RegexExp.FindReplace(input)
        Try
          Dim listOfVariables As ArrayList
          listOfVariables = .GetMatchArrayList("(ByVal|ByRef|\(|\se\s).*?As\s.*?(,|_|\))", False, RegexExp.FindReplace.regexExpOptions.CMWC, False)

          ' With no parameters, input is cleared and variables is not assigned, so a caller's
          ' Nothing stays Nothing.
          If listOfVariables.Count = 0 Then
            input = "" : Return ""
          End If

          Dim retVarTestText As String = "" 'Текст с переменными
          Dim retGetTestComment As String = "" 'строка с именами переменных через запятую
          Dim listOfVariablesSplit() As String

          For i As Int16 = 0 To listOfVariables.Count - 1
            ' A match that spans a line break stays unchanged in the list and gets no Dim line and
            ' no name in the return value.
            If listOfVariables(i).ToString.IndexOf(Environment.NewLine) = -1 Then
              ' Worked example: "(ByVal input As String," loses the spaces, the "(", ByVal and any
              ' ")", becomes "input As String,", and splits into "input", "As", "String,". At
              ' least three space-separated words are needed, or the index below throws.
              listOfVariables(i) = listOfVariables(i).Trim(" "c).Trim("(").Replace("ByVal ", "").Replace("ByRef ", "").Trim(")")
              listOfVariablesSplit = listOfVariables(i).ToString.Split(CType(" ", Char))
              listOfVariables(i) = listOfVariablesSplit(0) & " " & listOfVariablesSplit(1) & " " & _
                                   listOfVariablesSplit(2).Trim(",")
              retVarTestText &= "'Dim " & listOfVariables(i) & " = Nothing" & vbCrLf
              retGetTestComment &= ", " & listOfVariablesSplit(0)
              ' After its Dim line is written, the entry is reduced to the bare name, so variables
              ' ends up as a list of names.
              listOfVariables(i) = listOfVariablesSplit(0)
            End If
          Next

          ' The caller's input now receives the Dim lines, one per usable parameter, each ending
          ' in vbCrLf.
          input = retVarTestText

          variables = listOfVariables
          ' Substring(2) drops the leading ", ", so ", input, input1" becomes "input, input1".
          ' When no entry was usable, the string is empty and Substring(2) throws, which the Catch
          ' below rewraps.
          retVar = retGetTestComment.Substring(2)


        Catch ex As Exception
          Throw New Exception("Ошибка в CreateTests.GetVariables (Получить переменные из описания процедуры.)" & vbCrLf & _
                              "данные в момент ошибки" & vbCrLf & _
                              "input(Описание процедуры) = " & input.ToString & vbCrLf & _
                              vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
      End With
      Return retVar
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получаю имя процедуры
    ''' </summary>
    ''' <param name="selectionText">Текст в котором ищем имя процедуры </param>
    ''' <param name="type">Тип языковой конструкции : процедура,класс,свойство, будет занесен сюда</param>
    ''' <returns>Имя процедуры</returns>
    ''' <remarks>
    '''   Метод выделения имени функции или сабрутины из переданного текста. 
    ''' </remarks>
    Public Shared Function GetProcedureName(ByVal selectionText As String, Optional ByRef type As String = "") As String

      ' Kinds are tried in a fixed order and the first hit wins: procedure, property, enum, "name
      ' As", class or module, namespace. A text holding both a Sub and a class is reported as a
      ' function, and a class block containing any "x As" is reported as a variable.
      With New RegexExp.FindReplace(selectionText)
        ' Попробуем поискать сабрутину
        Try
          Dim result As String = .GetOneMatch(ProcedureName, False, RegexExp.FindReplace.regexExpOptions.CMWC)

          '-- 1 вид -----------------------------------------------------------------------
          If Not result = "" Then
            Dim ret() As String = result.Split(CType(" ", Char))
            type = LanguageType.ltFunction
            ' The procedure pattern stops before "(", so the last word is the name. "Public Shared
            ' Function GetTestResults" gives GetTestResults, and a plain Sub New match gives New.
            Return ret(ret.GetUpperBound(0)).Trim

          End If

          '-- 2 вид -----------------------------------------------------------------------
          result = .GetOneMatch(PropertyName, False, RegexExp.FindReplace.regexExpOptions.CMWC)
          If Not result = "" Then
            Dim ret() As String = result.Split(CType(" ", Char))
            type = LanguageType.ltProperty
            ' The property pattern starts with whitespace, so the split yields an empty first
            ' word. Example: " Property Count" gives "", "Property", "Count", and index 2 is the
            ' name.
            Return ret(2).Trim
          End If

          '-- 3 вид -----------------------------------------------------------------------
          result = .GetOneMatchByNumber(Enums, RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMWC)
          If Not result = "" Then
            Dim ret() As String = result.Split(CType(" ", Char))
            type = LanguageType.ltEnum
            ' The enum pattern also starts with whitespace. Example: " Public Enum Colors As Byte"
            ' gives "", "Public", "Enum", "Colors", ..., so index 3 is the name whatever follows
            ' on the line.
            Return ret(3).Trim
          End If

          '-- 4 вид -----------------------------------------------------------------------
          result = .GetOneMatch("\w*\sAs\s", False, RegexExp.FindReplace.regexExpOptions.CMWC)
          If Not result = "" Then
            Dim ret() As String = result.Split(CType(" ", Char))
            type = LanguageType.ltVariable
            Return ret(0).Trim
          End If

          '-- 5 вид -----------------------------------------------------------------------
          result = .GetOneMatch(ClassName, False, RegexExp.FindReplace.regexExpOptions.CMWC)
          If Not result = "" Then
            Dim ret() As String = result.Split(CType(" ", Char))
            type = LanguageType.ltClass
            Return ret(ret.GetUpperBound(0)).Trim
          End If

          '-- 6 вид -----------------------------------------------------------------------
          result = .GetOneMatch(ClassNameSpace, False, RegexExp.FindReplace.regexExpOptions.CMWC)
          If Not result = "" Then
            Dim ret() As String = result.Split(CType(" ", Char))
            type = LanguageType.ltNameSpace
            Return ret(ret.GetUpperBound(0)).Trim
          End If

          ' When nothing matched, result is "" and type keeps the value the caller passed in.
          Return result

        Catch ex As Exception

          Throw New Exception("Ошибка в CreateTests.GetProcedureName (Получить имя процедуры из переданного текста)" & vbCrLf & _
                              "данные в момент ошибки" & vbCrLf & _
                              "selectionText(Текст в котором ищем имя процедуры ) = " & selectionText.ToString & vbCrLf & _
                              vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
      End With
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получить описание процедуры из блока комментария к процедуре.
    ''' </summary>
    ''' <param name="input">Исходный текст программы на VB.NET</param>
    ''' <returns>описание процедуры</returns>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function GetProcedureDescription(ByVal input As String) As String
      Try
        ' Splitting on vbCrLf and rejoining with an empty separator removes the line breaks. A
        ' summary spread over several lines is therefore read as one line with its pieces run
        ' together.
        input = SysaLix.Common.Helper.Strings.ArrayToString(SysaLix.Common.Helper.Strings.StringToArray(input, vbCrLf, ""), "")

        With New RegexExp.FindReplace(input)
          ' Only the first summary is used. When there is none, the result is an empty string
          ' after the tag removal.
          GetProcedureDescription = .GetOneMatch(Summary, False, RegexExp.FindReplace.regexExpOptions.CMSWC)

          GetProcedureDescription = GetProcedureDescription.Replace("<summary>", "")
          GetProcedureDescription = GetProcedureDescription.Replace("</summary>", "")
          GetProcedureDescription = GetProcedureDescription.Replace("'''", "")
          GetProcedureDescription = GetProcedureDescription.Trim()
          Return GetProcedureDescription
        End With
      Catch ex As Exception
        Throw New Exception("Ошибка в CreateTests.GetProcedureName (Получить описание процедуры из блока комментария к процедуре)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "input(Блок описания процедуры) = " & input.ToString & vbCrLf & _
                            vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получаю неохваченные тестами процедуры, для вставки в тестовую программу.
    ''' </summary>
    ''' <param name="input">Исходный текст тестовой программы на VB.NET</param>
    ''' <param name="arrTests">Текст процедур вставляемых в тестовую программу</param>
    ''' <returns>строка с неохваченными процедурами</returns>
    ''' <remarks>
    ''' <para>intput = "тут текст тестовой программы"
    '''  Dim input As String = "<Test()> Public Sub CreateProcedureTestTemp()" & vbCrLf & _
    '''                        "Dim ;ew as string" & vbCrLf & _
    '''                        "End Sub" & vbCrLf & _
    '''                        "'End Sub" & vbCrLf & _
    '''                        "#End Region" & vbCrLf & _
    '''                        "'#End Region" & vbCrLf & _
    '''                        "<SetUp()> Public Sub SetUpTest()" & vbCrLf & _
    '''                        "Dim colors() = New String() {" & Chr(34) & "Red" & Chr(34) & ", " & Chr(34) & "Green" & Chr(34) & ", _" & vbCrLf & _
    '''                        "End Sub" & vbCrLf & _
    '''                        "#End Region" & vbCrLf & _
    '''                        "'#End Region" & vbCrLf & _
    '''                        "<TearDown()> Public Sub TearDownTest()" & vbCrLf & _
    '''                        "Dim colors() = New String() {" & Chr(34) & "Red" & Chr(34) & ", " & Chr(34) & "Green" & Chr(34) & ", _" & vbCrLf & _
    '''                         "End Sub" & vbCrLf & _
    '''                         "'#End Region" & vbCrLf
    '''   output = строка с неохваченными процедурами.</para>
    ''' </remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function GetMissingTests(ByVal input As String, ByVal arrTests As ArrayList) As String
      With New RegexExp.FindReplace(input)
        Try
          ' The SetUp and TearDown alternatives end at \r, so the test file needs CR line endings
          ' for them to be found.
          Dim arrExistingTests As ArrayList = .GetMatchArrayList("<Test\(\).*?Public\sSub\s.*?\)|<SetUp..>.*?\r|<TearDown..>.*?\r", False, RegexExp.FindReplace.regexExpOptions.CMSWC, False)

          For i As Int16 = 0 To arrExistingTests.Count - 1
            arrExistingTests(i) = GetProcedureName(arrExistingTests(i))
          Next

          Dim strMissingTests As String = "" 'Текст не охваченных тестами процедур
          Dim exists As Boolean

          For i As Int16 = 0 To arrTests.Count - 1
            exists = False
            For j As Int16 = 0 To arrExistingTests.Count - 1
              ' A test counts as present only when its declared name equals the procedure name
              ' plus "Test". arrTests must hold testMethods entries, which are read here through
              ' late binding.
              If arrTests(i).methodName & "Test" = arrExistingTests(j) Then
                exists = True
                Exit For
              End If
            Next
            ' Missing tests are appended in arrTests order, each followed by a blank line. An
            ' empty result means every entry was found.
            If Not exists Then strMissingTests &= arrTests(i).methodTest & vbCrLf & vbCrLf
          Next
          Return strMissingTests
        Catch ex As Exception

          Throw New Exception("Ошибка в CreateTests.GetMissingTests (Получаю текст тестовой программы, для которой необходимо вставить отсутсвующие тесты.)" & vbCrLf & _
                              "данные в момент ошибки" & vbCrLf & _
                              "input(Исходный текст тестовой программы на VB.NET) = " & input.ToString & vbCrLf & _
                              vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
      End With
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Из строки выделяю подстроку, начиная от указанного find до конца строки,
    ''' причем этот find последний из всез возможный find в строке.
    ''' </summary>
    ''' <param name="input">Строка для выделения подстроки</param>
    ''' <param name="find">Что ищем</param>
    ''' <param name="separator">Разделитель строк</param>
    ''' <param name="countToUp">Так же выводим строки плюс указанное количество строк выше последнего найденного</param>
    ''' <returns>найденная в строке iput подстрока</returns>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function GetLastSubstring(ByVal input As String, ByVal find As String, _
                                            Optional ByVal separator As String = vbCrLf, _
                                            Optional ByVal countToUp As Int16 = 0) As String

      ' Returns Nothing, not an empty string, when find does not occur.
      If (input.Length < find.Length) OrElse _
         (input.IndexOf(find) = -1) Then Return Nothing

      GetLastSubstring = ""

      Dim arrInput() As String = SysaLix.Common.Helper.Strings.StringToArray(input, separator, "")
      Try
        ' Worked example: lines a, X1, b, X2, c with find "X" and countToUp 1 give "b", "X2", "c",
        ' each followed by vbCrLf. Lines are always rejoined with vbCrLf whatever the separator.
        For i As Integer = arrInput.GetUpperBound(0) To 0 Step -1
          If arrInput(i).IndexOf(find) = -1 Then
            GetLastSubstring = arrInput(i) & vbCrLf & GetLastSubstring
          Else
            GetLastSubstring = arrInput(i) & vbCrLf & GetLastSubstring
            For j As Int16 = 1 To countToUp
              ' Stops at the first line, so i - j never goes below zero.
              If j > i Then Exit For
              GetLastSubstring = arrInput(i - j) & vbCrLf & GetLastSubstring
            Next

            Exit For
          End If
        Next
      Catch ex As Exception
        Throw New Exception("Ошибка в CreateTests.GetMinSubstring (Из строки выделяю подстроку, начиная от указанного find до конца строки, " & _
                            "причем этот find последний из всез возможный find в строке.)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "input(Строка для выделения подстроки) = " & input.ToString & vbCrLf & _
                            "find(Что ищем) = " & find.ToString & vbCrLf & _
                            vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
    End Function

    ''' -------------------------------------------------------------------
    ''' <summary>
    ''' Построение блока комментариев к выбранной процедуре.
    ''' </summary>
    ''' <param name="selectedText">Текст включающий процедуру с переменными</param>
    ''' <returns>Процедура с готовым блоком комментариев</returns>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function GetProcedureComments(ByVal selectedText As String) As String
      Dim retVar As String, variables As ArrayList
      retVar = "" : variables = New ArrayList
      Dim procType As String = ""
      Try
        ' procType receives the kind as numeric text, e.g. "0" for a procedure.
        Dim procName As String = GetProcedureName(selectedText, procType)

        Select Case procType
          Case LanguageType.ltFunction
            ' Only variables is taken from this call; it receives the parameter names.
            GetVariables(selectedText, variables)
            ' This opens a #Region that the returned text does not close.
            retVar &= "#Region  "" " & procName & " (_)"""
            retVar &= Environment.NewLine & CommentHeader & Environment.NewLine
            retVar &= CommentSummary & Environment.NewLine
            ' The guard is needed because with Count 0, CType(-1, Byte) would throw. The Byte
            ' counter also limits this loop to 256 parameters.
            If Not variables.Count = 0 Then
              For i As Byte = 0 To CType(variables.Count - 1, Byte)
                ' Example: the name input gives "''' <param name='input'> Description_missing
                ' </param>".
                retVar &= CommentParam.Replace("</PARAM/>", CType(variables(i), String)) & Environment.NewLine
              Next
            End If
            retVar &= CommentReturn & Environment.NewLine
            retVar &= CommentRemarks & Environment.NewLine
            retVar &= CommentDeveloper & Environment.NewLine
            ' The history line carries the current user name and the local date and time, so the
            ' output differs on every run.
            retVar &= CommentHistory.Replace("</HISTORY/>", "[" & Environment.UserName & "] " & Date.Now.ToLongDateString & " " & Date.Now.ToLongTimeString) & Environment.NewLine
            retVar &= CommentHeader

          Case LanguageType.ltProperty
            retVar &= CommentSummary

          Case LanguageType.ltVariable
            retVar &= CommentSummary

          Case LanguageType.ltEnum
            retVar &= CommentSummaryEnum

          Case LanguageType.ltClass
            retVar &= CommentSummary & Environment.NewLine
            retVar &= CommentRemarksClass & Environment.NewLine
            retVar &= CommentDeveloper & Environment.NewLine
            retVar &= CommentHistory.Replace("</HISTORY/>", "[" & Environment.UserName & "] " & Date.Now.ToLongDateString & " " & Date.Now.ToLongTimeString)

          Case LanguageType.ltNameSpace
            retVar &= CommentFile & Environment.NewLine
            retVar &= CommentRemarks & Environment.NewLine
            retVar &= CommentDeveloper & Environment.NewLine & Environment.NewLine

          Case Nothing
            retVar &= CommentSummary

        End Select

      Catch ex As Exception
        Throw New Exception("Ошибка в CreateTests.GetProcedureComments (Построение блока комментариев к выбранной процедуре.)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "selectedText(Текст включающий процедуру с переменными) = " & selectedText.ToString & vbCrLf & _
                            vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
      Return retVar
    End Function


    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получить структуру параметров о выбранной процедуре
    ''' </summary>
    ''' <param name="selectedText">Выбранный текст</param>
    ''' <param name="fileName">Файл  в котором содержится выбраный текст</param>
    ''' <param name="projectFile">Файл проекта в котором содержится fileName</param>
    ''' <returns>Возвращаем базовую структуру с полезной инфой</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllProcedureInfo(ByVal selectedText As String, ByVal fileName As String, _
                                               ByVal projectFile As String) As ProcedureInfo
      Dim procInfo As ProcedureInfo
      ' The project file is parsed first, only for RootNamespace. The parser then switches to the
      ' source file, and later to the selection.
      With New RegexExp.FindReplace(IO.FilesAndDir.FileToString(projectFile, "", ""))
        Try

          ' 1 Получаю основные Namespaces
          procInfo.RootNameSpace = .GetOneMatchByNumber("<RootNamespace>.*?</RootNamespace>", RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMSWC)
          ' Worked example: "<RootNamespace>My.App</RootNamespace>" becomes "<My.App</" after the
          ' first Replace, then "My.App" once "<", "/", spaces and CRLF are gone. Any "/" or space
          ' inside the value is removed as well.
          procInfo.RootNameSpace = procInfo.RootNameSpace.Replace("RootNamespace>", "").Replace(" ", "") _
            .Replace("<", "").Replace("/", "").Replace(vbCrLf, "")
          'Смена файла с проекта (VBProj) на тестируемый файл
          .TextToParse = IO.FilesAndDir.FileToString(fileName, "", "")

          ' 2 Namespace найденной процедуры 
          procInfo.ClassNameSpace = .GetOneMatchByNumber(ClassNameSpace, RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMSWC)
          If Not procInfo.ClassNameSpace = "" Then
            Dim nameSpaceParts() As String = procInfo.ClassNameSpace.Trim.Split(CType(" ", Char))
            ' The first namespace line of the file is used. After Trim its second word is the
            ' name, e.g. "Namespace Tools.Forms" gives Tools.Forms.
            procInfo.ClassNameSpace = nameSpaceParts(1).Trim
          End If

          ' 3 Объединяем RootNameSpace + ClassNameSpace
          If (procInfo.RootNameSpace.Length = 0) Then
            procInfo.ClassNameSpaceFull = procInfo.ClassNameSpace
          Else
            ' Example: RootNamespace My.App and file namespace Tools give My.App.Tools. Without a
            ' RootNamespace, only Tools is used.
            procInfo.ClassNameSpaceFull = procInfo.RootNameSpace & "." & procInfo.ClassNameSpace
          End If

          'Имя класса из выделенного текста
          procInfo.ClassName = .GetOneMatchByNumber(ClassName, RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMWC)
          ' The class name comes from the first class or module declaration in the file, not from
          ' the selection; its last word is kept.
          Dim classNameParts() As String = procInfo.ClassName.Split(CType(" ", Char))
          procInfo.ClassName = classNameParts(classNameParts.GetUpperBound(0)).Replace(vbCr, "").Replace(Chr(19), "")

          'Имя процедуры
          procInfo.ProcedureName = GetProcedureName(selectedText, procInfo.ProcedureType)
          'Имя контрола
          If (procInfo.ProcedureName.IndexOf("_") > 0) AndAlso (procInfo.ProcedureName.IndexOf("_Load") = -1) Then procInfo.СontrolName = procInfo.ProcedureName.Substring(0, procInfo.ProcedureName.IndexOf("_"))

          'коротное имя для контрола
          procInfo.ShortName = GetControlShortName(procInfo.ProcedureName)
          'человеческое объяснение контрола
          procInfo.ActionName = GetActionName(procInfo.ShortName)

          'Переменные из выделенного текста
          .TextToParse = selectedText
          ' VariablesList is first set to the whole selection only because GetVariables takes its
          ' first argument ByRef and overwrites it. The return value then replaces it with the
          ' parameter names, e.g. "input, input1". selectedText itself stays unchanged.
          procInfo.VariablesList = selectedText
          'Убираем ByVal и ByRef
          procInfo.VariablesList = GetVariables(procInfo.VariablesList, procInfo.VariablesArray)

          'Summary из выделенного текста
          procInfo.Summary = .GetOneMatchByNumber(Summary, RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMSWC)
          procInfo.Summary = procInfo.Summary.Replace("<summary>", "")
          procInfo.Summary = procInfo.Summary.Replace("</summary>", "").Replace("'''", "")
          procInfo.Summary = procInfo.Summary.Trim
          Dim summaryLines() As String = procInfo.Summary.Split(CType(vbCr, Char)) 'только первая строка summary
          procInfo.SummaryFirstLine = summaryLines(0)
          'Remarks из выделенного текста
          procInfo.Remarks = .GetOneMatchByNumber(Remarks, RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMSWC)
          procInfo.Remarks = procInfo.Remarks.Replace("</remarks>", "")
          procInfo.Remarks = procInfo.Remarks.Replace(vbCr, "").Replace(vbLf, " ")
          procInfo.Remarks = procInfo.Remarks.Replace("<remarks>", "</remarks/>").Trim
          'Комментарий к процедуре
          If selectedText.IndexOf("<summary>") = -1 Then 'если нет комента
            ' Without a summary, a new comment block is built, IsCommentValid stays False and
            ' VariablesList1 stays Nothing.
            procInfo.ProcedureComment = GetProcedureComments(selectedText)
          Else
            'Проверяем валидность параметров переданных в метод с их комментариями
            Dim varListFromComments As New ArrayList
            procInfo.VariablesList1 = GetVariablesFromComments(selectedText, varListFromComments)
            ' Both lists are sorted, so the order of param tags need not match the order of
            ' parameters. VariablesArray is left sorted for the caller.
            varListFromComments.Sort()

            If Not procInfo.VariablesArray Is Nothing Then
              procInfo.VariablesArray.Sort()
              ' Different counts leave IsCommentValid False. So does a procedure without
              ' parameters, whose VariablesArray stays Nothing.
              If varListFromComments.Count = procInfo.VariablesArray.Count Then
                For iCount As Int16 = 0 To CType(varListFromComments.Count - 1, Int16)
                  ' IsCommentValid ends True only when every position matched; the first
                  ' difference sets False and stops.
                  If varListFromComments(iCount) <> procInfo.VariablesArray(iCount) Then
                    procInfo.IsCommentValid = False
                    Exit For
                  End If
                  procInfo.IsCommentValid = True
                Next
              End If
            End If
          End If

          ' This is the fixed template text, the same for every procedure.
          procInfo.ProcedureRegion = Region

          Return procInfo
        Catch ex As Exception
          Throw New Exception("Ошибка в Helper.GetAllProcedureInfo (Получить структуру параметров о выбранной процедуре)" & vbCrLf & _
                              "данные в момент ошибки" & vbCrLf & _
                              "selectedText(Выбранный текст) = " & selectedText.ToString & vbCrLf & _
                              "fileName(Файл  в котором содержится выбраный текст) = " & fileName.ToString & vbCrLf & _
                              "projectFile(Файл проекта в котором содержится fileName) = " & projectFile.ToString & vbCrLf & _
                              vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
      End With
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получить список переменых из блока комментария
    ''' </summary>
    ''' <param name="selectedText">Текс с боком комментария</param>
    ''' <param name="arrVariables">Возвращаю массив переменных процедуры</param>
    ''' <returns>список переменных  через запятую</returns>
    ''' <remarks>Используется для проверки корректности списка параметров в методе и описания параметров в comment</remarks>
    Public Shared Function GetVariablesFromComments(ByVal selectedText As String, ByRef arrVariables As ArrayList) As String
      ' The list is replaced even if nothing is found, so the caller never sees its earlier
      ' contents.
      arrVariables = New ArrayList
      Dim retVarTestText As String = ""  ' Текст с переменными
      Try
        ' Эта регулярка отбирает параметры процедуры
        With New RegexExp.FindReplace(selectedText)
          Dim paramMatch As System.Text.RegularExpressions.Match = .GetMatchObject(Params, False, RegexExp.FindReplace.regexExpOptions.CMSWC)

          Dim i As Int16 = 0
          ' The outer condition is always true, since i is at least 1. The Exit While below is the
          ' only way out, and reaching the inner limit starts over with i = 1.
          While i >= 0
            i = 1
            Do
              Dim groups() As String = .GetMatchGroups(paramMatch, i - 1)


              ' No further match ends the scan.
              If groups Is Nothing OrElse groups(0) Is Nothing Then
                Exit While
              End If

              arrVariables.Add(groups(0))
              'Если параметр (param) sender или e, то не вставляю его как тестируемый параметр
              If groups(0) <> "sender" And groups(0) <> "e" Then
                ' Worked example: name input and description Source text give "input(Source text)
                ' = " + input.ToString + vbcrlf + _, the same shape as the data lines in this
                ' file's Catch messages.
                retVarTestText &= """" & groups(0) & "(" & groups(1) & ") = "" + " & _
                  groups(0) & ".ToString + vbcrlf + _" & vbCrLf
              End If
              i += 1
            Loop While i <= 32576
          End While

        End With
        Return retVarTestText
      Catch ex As Exception

        Throw New Exception("Ошибка в Helper.GetVariablesFromComments (Получить список переменых из блока комментария)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "selectedText(Текс с боком комментария) = " & selectedText.ToString & vbCrLf & _
                            "arrVariables(Возвращаю массив переменных процедуры ) = " & arrVariables.ToString & vbCrLf & _
                            vbCrLf & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получить короткое имя контрола , по его описанию свойства Text если это необходимо или 
    '''     по его Name если это необходимо !    
    ''' </summary>
    ''' <param name="line">Имя контрола или свойтсва</param>
    ''' <returns>Возвращаем сокращение имени контрола</returns>
    ''' <remarks></remarks>
    Public Shared Function GetControlShortName(ByVal line As String) As String
      Dim shortName As String = "", isFindShortName As Boolean = False
      ' Three-letter prefixes are tried first. Names shorter than three characters go straight to
      ' the two-letter check.
      If line.Length >= 3 Then
        shortName = line.Substring(0, 3)
        ' Prefixes are case-sensitive. A prefix added here needs its own Case in GetActionName to
        ' get a description.
        Select Case shortName

          Case "btn", "cmd", "Btn", "Mnu", "mnu"
            isFindShortName = True
          Case "cmb"
            isFindShortName = True
          Case "lst"
            isFindShortName = True
          Case "chk"
            isFindShortName = True
          Case "txt"
            isFindShortName = True
          Case "grp"
            isFindShortName = True
          Case "spl"
            isFindShortName = True
          Case "lbl"
            isFindShortName = True
          Case "pnl"
            isFindShortName = True
          Case "pb"
            isFindShortName = True
          Case "dtp"
            isFindShortName = True
          Case Else
            shortName = ""
        End Select
      End If
      ' Two-letter prefixes are tried only when no three-letter one matched. Examples:
      ' btnSave_Click gives btn, lvItems_Click gives lv, and Form1_Load gives "".
      If Not isFindShortName And line.Length >= 2 Then
        shortName = line.Substring(0, 2)
        Select Case shortName
          Case "lv", "lw", "tv", "tp", "TT"
          Case Else
            shortName = ""
        End Select
      End If
      Return shortName
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Получить действие параметра на языке  человека
    ''' </summary>
    ''' <param name="shortName">Короткое имя контрола</param>
    ''' <returns>Возвращаем человеческое мнение контролла без GotFocus ну и тд </returns>
    ''' <remarks></remarks>
    Public Shared Function GetActionName(ByVal shortName As String) As String
      ' Every description starts with "[" and has no closing bracket. An unknown prefix gives "".
      Select Case shortName
        Case "btn", "cmd", "Mnu", "mnu"
          Return "[Кнопка"
        Case "cmb"
          Return "[Окно прокрутки"
        Case "lst"
          Return "[Список выбора"
        Case "lv"
          Return "[Таблица выбора"
        Case "tp"
          Return "[Закладка"
        Case "chk"
          Return "[Флаг"
        Case "txt"
          Return "[Текстовое поле"
        Case "grp"
          Return "[Групповой блок"
        Case Else
          Return ""
      End Select
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Запись текста в строковые ресурсы начало
    ''' При условия , что
    ''' 1.Существуют строки помеченные комментарием controlName
    ''' 2.Иначе строка добавляется перед End Module (End Class)
    ''' </summary>
    ''' <param name="fileName">HelpText.vb</param>
    ''' <param name="regex">Ключ для поиска в файле HelpText</param>
    ''' <param name="controlName">Ключ для переименования(или наоборот) ремаркса</param>
    ''' <param name="controlText">Текст для добавления к коммаенту(или его изъятия)</param>
    ''' <returns>A boolean result. Is it worked or not?</returns>
    ''' <remarks></remarks>
    Public Shared Function WriteToStrings(ByVal fileName As String, ByVal regex As String, _
                                          ByVal controlName As String, ByVal controlText As String) As Boolean

      Dim retVarString As String = ""

      With New RegexExp.FindReplace(IO.FilesAndDir.FileToString(fileName, "", ""))

        ' When no line matches regex, a new member is inserted before the End Module or End Class
        ' line.
        If .GetOneMatch(regex, False, RegexExp.FindReplace.regexExpOptions.CMWC) = "" Then

          'set empty text

          If controlText Is Nothing Then
            'граф. элемент также выполняет роль разделителяв текстовом файле для классификатора строковых ресурсов
            retVarString = .Replace("\bEnd\s(Module|Class)\b.*", "    Friend Shared " & controlName & " As String = 'графическая кнопка или контрол без свойства Text" & vbCrLf & "$0", False, RegexExp.FindReplace.regexExpOptions.CMWC)
          Else
            retVarString = .Replace("\bEnd\s(Module|Class)\b.*", "    Friend Shared " & controlName & " As String = """ & controlText & """" & vbCrLf & "$0", False, RegexExp.FindReplace.regexExpOptions.CMWC)
          End If
          If retVarString = "" Then
            MsgBox("Ошибка при замене End\sModule.* на     Friend Shared " & controlName & " As String = """ & controlText & """" & vbCrLf & "End Class", MsgBoxStyle.Critical)
            Return False
          End If

          IO.FilesAndDir.WriteFile(fileName, retVarString, "")
        Else

          ' An existing entry is rewritten in place. With controlText Nothing, retVarString stays
          ' "" and the length check below throws.
          If Not controlText Is Nothing Then
            retVarString = .Replace(regex, "    Friend Shared " & controlName & " As String = """ & controlText & """" & vbCrLf, False, RegexExp.FindReplace.regexExpOptions.CMWC)
          End If

          If retVarString Is Nothing Then
            Return False
          End If
          ' A result shorter than 120 characters is rejected with an exception, and the file is
          ' not written.
          If retVarString.Length < 120 Then
            Throw New Exception("Ошибка при замене " & controlName & " на     Friend Shared " & controlName & " = """ & controlText & """" & vbCrLf & "End Class" & _
             "в файле - " & fileName)
          End If

          IO.FilesAndDir.WriteFile(fileName, retVarString, "")
        End If

      End With

      ' False comes from a file without an End Module or End Class line, which is left as it is,
      ' or from a Replace that returned Nothing. This method has no Try, so file errors reach the
      ' caller unwrapped.
      Return True
      'Запись текста в строковые ресурсы конец
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Записать в процедуру PrepareHelp ToolTip, FlatStyle и свойство TEXT контрола
    ''' </summary>
    ''' <param name="regexFind">Что ищем в процедуре PrepareHelp</param>
    ''' <param name="regexReplace">На что меняем в процедуре PrepareHelp</param>
    ''' <param name="textToParse">Текст для замены</param>
    ''' <param name="fileName">Файл куда сохранять результаты</param>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------
    Public Shared Function WriteToPrepareHelp(ByVal regexFind As String, ByVal regexReplace As String, _
                                              ByVal textToParse As String, ByVal fileName As String) As String
      Try
        With New RegexExp.FindReplace(textToParse)
          Dim result As String = .Replace(regexFind, regexReplace, False, RegexExp.FindReplace.regexExpOptions.CMWC)
          ' An empty result means regexFind matched nothing, so the text is inserted before the
          ' End Sub 'prepareHelp line. The four dots take up the indent, which the replacement
          ' writes back as four spaces.
          If result.Length = 0 Then result = .Replace("....End.Sub.'prepareHelp", regexReplace & vbCrLf & "    End Sub 'prepareHelp", False, RegexExp.FindReplace.regexExpOptions.CMWC)

          ' When neither pattern matched, nothing is written and "" is returned.
          If result.Length = 0 Then
            MsgBox("не могу найти ....End.Sub.'prepareHelp", MsgBoxStyle.Critical)
            Return ""
          End If

          ' textToParse must be the whole file content, since the result overwrites fileName.
          IO.FilesAndDir.WriteFile(fileName, result, "")
          Return result
        End With
      Catch ex As Exception

        Throw New Exception("Ошибка в Helper.WriteToPrepareHelp (Записать в процедуру PrepareHelp ToolTip, FlatStyle и свойство TEXT контрола)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "find(Что ищем в процедуре PrepareHelp) = " & regexFind.ToString & " " & _
                            "replace(На что меняем в процедуре PrepareHelp) = " & regexReplace.ToString & " " & _
                            "textToParse(Текст для замены) = " & textToParse.ToString & " " & _
                            "fileName(Файл куда сохранять результаты) = " & fileName.ToString & " " & vbCrLf & _
                             SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Записать в блок #Region ControlDescription инфо о контроле и его TT
    ''' </summary>
    ''' <param name="regexFind">Что ищем</param>
    ''' <param name="regexReplace">На что меняем</param>
    ''' <param name="textToParse">Текст для замены</param>
    ''' <param name="fileName">Файл куда сохранять результаты</param>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------
    Public Shared Function WriteToControlDescription(ByVal regexFind As String, ByVal regexReplace As String, _
                                                     ByVal textToParse As String, ByVal fileName As String) As String
      Try
        With New RegexExp.FindReplace(textToParse)
          Dim result As String = .Replace(regexFind, regexReplace, False, RegexExp.FindReplace.regexExpOptions.CMSWC)
          ' Same fallback as WriteToPrepareHelp: the text goes in just before the closing
          ' ControlDescription region line, which is written back.
          If result.Length = 0 Then result = .Replace("\#End.Region.'ControlDescription", regexReplace & vbCrLf & "#End Region 'ControlDescription", False, RegexExp.FindReplace.regexExpOptions.CMWC)

          If result.Length = 0 Then
            MsgBox("не могу найти #End Region 'ControlDescription", MsgBoxStyle.Critical)
            Return ""
          End If

          IO.FilesAndDir.WriteFile(fileName, result, "")
          Return result
        End With
      Catch ex As Exception

        Throw New Exception("Ошибка в Helper.WriteToControlDescription (Записать в блок #Region ControlDescription инфо о контроле и его TT)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "find(Что ищем) = " & regexFind.ToString & " " & _
                            "replace(На что меняем) = " & regexReplace.ToString & " " & _
                            "textToParse(Текст для замены) = " & textToParse.ToString & " " & _
                            "fileName(Файл куда сохранять результаты) = " & fileName.ToString & " " & _
                             SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' По входному файлу от nunit-console результатов тестирования получаю кол-во неуспешных тестов
    ''' </summary>
    ''' <param name="fileName">Имя Xml файла с результатами тестирвоания от nunit-console</param>
    ''' <returns>Кол-во неуспешных тестов</returns>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Shared Function GetTestResults(ByVal fileName As String) As Int32
      Dim regexPattern As String = "<test-results.*?failures=""(\d+)"
      ' Returning -1 for a missing file or Nothing keeps that case apart from a run with 0
      ' failures.
      If (fileName Is Nothing) OrElse (System.IO.File.Exists(fileName) = False) Then Return -1
      Try
        With New RegexExp.FindReplace(IO.FilesAndDir.FileToString(fileName, "", ""))
          ' The code expects str to hold the matched text from <test-results up to the digits, not
          ' only the captured group.
          Dim str As String = .GetOneMatchByNumber(regexPattern, RegexExp.FindReplace.numberMatch.First, RegexExp.FindReplace.regexExpOptions.CMSWC)
          Dim positionForDrop As Integer = str.IndexOf("failures=")
          ' "failures= ".Length is 10, one more than "failures=", so the opening quote is skipped
          ' too. Example: a match ending in failures="3 gives 3.
          Return CInt(str.Substring(positionForDrop + "failures= ".Length))
        End With
      Catch ex As Exception
        Throw New Exception("Ошибка в Helper.GetTestResults (По входному файлу от nunit-console результатов тестирования получаю кол-во неуспешных тестов)" & vbCrLf & _
                            "данные в момент ошибки" & vbCrLf & _
                            "fileName( Имя Xml файла с результатами тестирвоания от nunit-console ) = " & fileName.ToString & vbCrLf & _
                             SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      End Try
    End Function
#End Region

  End Class
End Namespace
