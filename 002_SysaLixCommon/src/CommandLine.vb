Imports System.Text.RegularExpressions

''' <summary>
''' Key value pair collection based on StringDictionary,
''' filled from the switches of the process command line.
''' </summary>
Public Class CommandLine : Inherits System.Collections.Specialized.StringDictionary

  Private lastName As String = Nothing
  Private trimChars As Char() = New Char() {""""c, "'"c}
  ''' <summary>
  ''' A switch starts with "/", "-" or "--", then a name of word characters, an optional ":" or "=",
  ''' and the rest as its value. For example, "/port:8080" gives name "port" and value "8080".
  ''' </summary>
  Public nameValueRegex As New Regex("^([/-]|--){1}(?<name>\w+)([:=])?(?<value>.+)?$", RegexOptions.Compiled)

  Public errors As String = ""

  ''' <summary>
  ''' Parses the entire process command line; nothing is parsed when args is empty.
  ''' </summary>
  Public Sub New(ByVal args As String())
    Dim arg As String
    Dim parts(30) As String

    SysaLix.Common.Helper.Strings.Split(System.Environment.CommandLine, " /", parts)
    For count As Integer = 0 To parts.Length - 1
      parts(count) = "/"c & parts(count)
    Next

    ' args only decides whether parsing happens. The switches themselves always come from
    ' Environment.CommandLine.
    If args Is Nothing OrElse args.Length = 0 Then Exit Sub
    Try
      For Each arg In parts
        ' Look for new parameters (-,/ or --) and a possible 
        ' value (=: and value)
        Dim m As Match = nameValueRegex.Match(arg)

        ' Add always first Name/Value set

        If m.Success Then
          lastName = m.Groups("name").Value
          ' StringDictionary keys ignore case, so a repeated switch name makes Add throw. Parsing
          ' stops at that point, the entries already added stay, and the details go to errors.
          Me.Add(lastName, m.Groups("value").Value.Trim(trimChars))
        Else
          ' only want one instance of each name, we 
          ' assign the value to that (last in wins)
          If Not lastName Is Nothing Then
            ' A token that is not a switch replaces the value of the switch before it.
            Me.Item(lastName) = arg.Trim(trimChars)
          End If
        End If
      Next
    Catch ex As Exception
      errors = SysaLix.Common.Logger.FixIt.ErrorDetails(ex)
    End Try
  End Sub


End Class
