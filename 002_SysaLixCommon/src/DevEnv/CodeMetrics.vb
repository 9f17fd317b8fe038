' Computes simple size and complexity figures for one Visual Basic procedure from source text,
' using regular expressions run through FindReplace. GetProcedureText cuts a named procedure out
' of class text by joining BeginProcedure, the name and EndProcedure into one pattern. The text
' overload of GetProcedireMetrics then counts total, comment, blank and continued lines, derives
' lines of code by subtraction, and takes a decision-point count from GetCyclomaticComplexity.
' Every count is a separate regex pass, so the figures depend on the exact indentation and line
' endings in the text.
Imports Microsoft.Win32
Imports SysaLix.Common.RegexExp
Imports SysaLix.Common.Logger
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Drawing

Namespace DevEnv

  Public Class CodeMetrics
        ''' <summary>
        ''' Counts are held in Short and complexity in Byte; a larger Integer count does not fit,
        ''' the conversion throws, and the Catch in GetProcedireMetrics rewraps it.
        ''' </summary>
        Structure Metrics
            Dim procedureName As String
            Dim totalLinesProcedure As Short
            Dim commnentsLine As Short
            Dim emptyLinesCount As Short
            Dim linesOfCode As Short
            Dim cyclomaticComplexity As Byte
            Dim logicalLines As Short
        End Structure
        '*** выражение начала метода
        Public Const BeginProcedure As String = "(Public|Private|Protected|Friend|Protected\sFriend)\s(Overloads\s|Overrides\s|Overridable\s|NotOverridable\s|MustOverride\s|Shadows\s|Shared\s|)(Function\s|Sub\s)"
        '*** выражение окончания метода
        Public Const EndProcedure As String = "\(.*?\s\s\s\sEnd\s(Function|Sub|Module)"
        '*** выражение для поиска строк заканчивающихся на _
        Public Const RegexLogicalLines As String = ".*\s_\r"
        '*** выражение для определения вхождение конструкций if
        Public Const RegexIf As String = "^\s+?[^']\s{2,}?If\s"
        '*** выражение для определения вхождение конструкций ElseIf
        Public Const RegexElseIf As String = "^\s+?[^']\s{2,}?ElseIf\s"
        '*** выражение для определения вхождение конструкций Case
        Public Const RegexCase As String = "^\s+?[^']\s{2,}?Case\s"
        '*** выражение для определения вхождение конструкций DO
        Public Const RegexDo As String = "^\s+?[^']\s{2,}?Do\s"
        '*** выражение для определения вхождение конструкций For
        Public Const RegexFor As String = "^\s+?[^']\s{2,}?For\s"

#Region "Метрики кода"

    '*** Дественник строк кода
    Public Shared Function GetProcedireMetrics(ByVal classText As String, ByVal procName As String) As Metrics
      Dim procedureText As String
      '*** построение метрик по тексту процедуры
      procedureText = GetProcedureText(classText, procName)
      ' Metrics is a Structure, so Nothing here yields a value with zero counts and a null
      ' procedureName, not a null reference.
      If procedureText Is Nothing OrElse procedureText = "" Then
        Return Nothing
      End If
      ' Resolves to the single-string overload, which measures the extracted text.
      GetProcedireMetrics = GetProcedireMetrics(procedureText)
    End Function

    '*** Дественник строк кода
    Public Shared Function GetProcedireMetrics(ByVal procedureText As String) As Metrics
      Try
        ' Each count is its own regex pass over the same FindReplace. Lines of code is total minus
        ' comment, continuation and blank lines, e.g. 20 - 3 - 2 - 4 = 11.
        Dim fRReg As New FindReplace(procedureText)
        '*** определяем временные метрики
        Dim tempMetrics As Metrics = Nothing
        tempMetrics.procedureName = Helper.GetProcedureName(procedureText, "")
        '*** получение общего кол-ва строк с кодом в приведенной процедуре
        tempMetrics.totalLinesProcedure = fRReg.GetMatchArrayList("^.*$", False, FindReplace.regexExpOptions.CMWC, False).Count
        '*** получение кол-ва строк комментариев в приведенной процедуре
        tempMetrics.commnentsLine = fRReg.GetMatchArrayList("^\s+'.*?$", False, FindReplace.regexExpOptions.CMWC, False).Count
        If tempMetrics.commnentsLine = -1 Then
          tempMetrics.commnentsLine = 0
        End If
        '*** получение кол-ва пустых строк в приведенной процедуре
        tempMetrics.emptyLinesCount = fRReg.GetMatchArrayList("^\r", False, FindReplace.regexExpOptions.CMWC, False).Count
        If tempMetrics.emptyLinesCount = -1 Then
          tempMetrics.emptyLinesCount = 0
        End If
        '*** получение кол-ва строк заканчивающихся символом подчеркивания - _
        tempMetrics.logicalLines = GetCountLogicalLines(procedureText)
        '*** получение кол-ва строк содержащие код
        tempMetrics.linesOfCode = tempMetrics.totalLinesProcedure - tempMetrics.commnentsLine - tempMetrics.logicalLines - tempMetrics.emptyLinesCount
        '*** Цикломатической сложности
        tempMetrics.cyclomaticComplexity = GetCyclomaticComplexity(procedureText)

        fRReg = Nothing
        Return tempMetrics

      Catch ex As Exception
        ' Rewraps any failure, including an overflowing count, with the procedure text attached.
        Throw New Exception("Ошибка в CodeMetrics.ProcedireMetrics (Построение метрик для процедуры)" + vbCrLf + _
                            "данные в момент ошибки" + vbCrLf + _
                            "procedureText(Текст процедуры) = " + procedureText.ToString + vbCrLf + vbCrLf + _
                            FixIt.ErrorDetails(ex))
      End Try

    End Function

    '*** Получение текста процедуры
    Public Shared Function GetProcedureText(ByVal classText As String, ByVal procName As String) As String
      '*** выделяем текст и функции
      Dim fRReg As New FindReplace(classText)
      ' procName is inserted into the pattern as regex text, so characters such as "(" in it act
      ' as regex syntax. The match stops at the first End Function, End Sub or End Module preceded
      ' by four whitespace characters, so the indentation of the closing line decides where the
      ' text ends; only the first match is returned.
      Return fRReg.GetOneMatchByNumber(BeginProcedure + procName + EndProcedure, FindReplace.numberMatch.First, FindReplace.regexExpOptions.CMSWC)
    End Function

    '*** получение кол-ва строк заканчивающихся символом подчеркивания - _
    Public Shared Function GetCountLogicalLines(ByVal procedureText As String) As Integer
      Try
        Dim fRReg As New FindReplace(procedureText)
        ' Counts lines whose last characters before the CR are whitespace and an underscore, i.e.
        ' continued lines.
        Return fRReg.GetMatchArrayList(RegexLogicalLines, False, FindReplace.regexExpOptions.CMWC, False).Count
      Catch ex As Exception
        Throw New Exception("Ошибка в CodeMetrics.GetCountLogicalLines (Получить кол-во строк заканчивающихся символом подчеркивания - _)" + vbCrLf + _
                            "данные в момент ошибки" + vbCrLf + _
                            "procedureText(Текст процедуры) = " + procedureText.ToString + vbCrLf + vbCrLf + _
                            FixIt.ErrorDetails(ex))
      End Try
    End Function

    '*** Цикломатической сложности - определяет количество точек принятия решения
    Public Shared Function GetCyclomaticComplexity(ByVal procedureText As String) As Integer
      Try
        '*** условие IF
        Dim fRReg As New FindReplace(procedureText)
        ' Sums the matches of the If, ElseIf, Case, Do and For patterns, each run separately.
        Dim ArrList As ArrayList = fRReg.GetMatchArrayList(RegexIf, False, FindReplace.regexExpOptions.CMWC, False)
        Dim cycloComplexity As Integer = ArrList.Count
        '*** условие ElseIf
        ArrList = fRReg.GetMatchArrayList(RegexElseIf, False, FindReplace.regexExpOptions.CMWC, False)
        cycloComplexity = cycloComplexity + ArrList.Count
        '*** условие Case
        ArrList = fRReg.GetMatchArrayList(RegexCase, False, FindReplace.regexExpOptions.CMWC, False)
        cycloComplexity = cycloComplexity + ArrList.Count
        '*** условие Do
        ArrList = fRReg.GetMatchArrayList(RegexDo, False, FindReplace.regexExpOptions.CMWC, False)
        cycloComplexity = cycloComplexity + ArrList.Count
        '*** условие For
        ArrList = fRReg.GetMatchArrayList(RegexFor, False, FindReplace.regexExpOptions.CMWC, False)
        ' The +1 is the single path a procedure has with no branches; e.g. 2 If, 1 ElseIf, 3 Case,
        ' 0 Do and 1 For give 8.
        cycloComplexity = cycloComplexity + (ArrList.Count + 1)
        Return cycloComplexity
      Catch ex As Exception
        ' Rewraps the failure with the procedure text attached.
        Throw New Exception("Ошибка в CodeMetrics.GetCyclomaticComplexity (Получить кол-во в которых принимается решение )" + vbCrLf + _
                            "данные в момент ошибки" + vbCrLf + _
                            "procedureText(Текст процедуры) = " + procedureText.ToString + vbCrLf + vbCrLf + _
                            FixIt.ErrorDetails(ex))
      End Try
    End Function

#End Region

  End Class

End Namespace
