Option Strict On
Option Explicit On

Imports System.Xml

Namespace XML
''' <summary>
''' Ключи раздела appSettings (или другого раздела) файла .config: &lt;add key="..." value="..." /&gt;.
''' Файл читается при создании; комментарии и отступы файла сохраняются при записи.
''' </summary>
Public Class AppSettings
    Implements IDisposable, IEnumerable(Of AppSetting)

    ''' <summary>Путь XPath к разделу, например "configuration//appSettings"</summary>
    Public APPSETTINGS_ELEMENT As String
    ''' <summary>Add(AppSetting) и Update сразу записывают файл; иначе запись при Dispose</summary>
    Public AutoSave As Boolean = False

    Private ReadOnly fileName As String
    Private ReadOnly doc As New XmlDocument
    Private isChanged As Boolean = False

    Public Sub New(ByVal fileName As String, ByVal section As String)
        Me.New(fileName, False, "", section)
    End Sub

    ''' <param name="fileName">Файл .config</param>
    ''' <param name="createIfMissing">Создать файл, если его нет</param>
    ''' <param name="rootElement">Корневой элемент, "" - configuration</param>
    ''' <param name="section">Раздел, например appSettings</param>
    Public Sub New(ByVal fileName As String, ByVal createIfMissing As Boolean, ByVal rootElement As String, ByVal section As String)
        If rootElement = "" Then rootElement = "configuration"
        Me.fileName = fileName
        APPSETTINGS_ELEMENT = rootElement & "//" & section
        doc.PreserveWhitespace = True
        If createIfMissing AndAlso Not System.IO.File.Exists(fileName) Then
            doc.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<" & rootElement & ">" & vbCrLf & "  <" & section & ">" & vbCrLf & "  </" & section & ">" & vbCrLf & "</" & rootElement & ">" & vbCrLf)
        Else
            doc.Load(fileName)
        End If
    End Sub

    Public Function KeyExists(ByVal key As String) As Boolean
        Return FindItem(key) IsNot Nothing
    End Function

    ''' <returns>Значение ключа; Nothing, если ключа нет</returns>
    Public Function GetValue(ByVal key As String) As String
        Dim item As XmlElement = FindItem(key)
        If item Is Nothing Then Return Nothing
        Return item.GetAttribute("value")
    End Function

    ''' <summary>Добавить ключ или изменить его значение; файл записывается сразу</summary>
    ''' <param name="type">тип данных, в файле не хранится: значения .config - строки</param>
    ''' <param name="description">комментарий &lt;!-- "key" description --&gt; над новым ключом</param>
    Public Sub Add(ByVal key As String, ByVal value As String, ByVal type As String, ByVal description As String)
        SetValue(key, value, description)
        Save()
    End Sub

    Public Sub Add(ByVal setting As AppSetting)
        SetValue(setting.Key, setting.Value, setting.Description)
        If AutoSave Then Save()
    End Sub

    Public Sub Update(ByVal setting As AppSetting)
        Add(setting)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of AppSetting) Implements IEnumerable(Of AppSetting).GetEnumerator
        Dim list As New List(Of AppSetting)
        Dim section As XmlNode = doc.SelectSingleNode(APPSETTINGS_ELEMENT)
        If section IsNot Nothing Then
            For Each item As XmlNode In section.SelectNodes("add")
                list.Add(New AppSetting(DirectCast(item, XmlElement).GetAttribute("key"), DirectCast(item, XmlElement).GetAttribute("value"), "", ""))
            Next
        End If
        Return list.GetEnumerator()
    End Function

    Private Function GetEnumeratorObject() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If isChanged Then Save()
    End Sub

    Private Function FindItem(ByVal key As String) As XmlElement
        Dim section As XmlNode = doc.SelectSingleNode(APPSETTINGS_ELEMENT)
        If section Is Nothing Then Return Nothing
        For Each item As XmlNode In section.SelectNodes("add")
            If DirectCast(item, XmlElement).GetAttribute("key") = key Then Return DirectCast(item, XmlElement)
        Next
        Return Nothing
    End Function

    Private Sub SetValue(ByVal key As String, ByVal value As String, ByVal description As String)
        Dim item As XmlElement = FindItem(key)
        If item Is Nothing Then
            Dim section As XmlNode = doc.SelectSingleNode(APPSETTINGS_ELEMENT)
            If section Is Nothing Then
                section = doc.DocumentElement.AppendChild(doc.CreateElement(APPSETTINGS_ELEMENT.Substring(APPSETTINGS_ELEMENT.LastIndexOf("/"c) + 1)))
            End If
            ' New lines go before the closing tag's indent, each on its own indented line.
            Dim closing As XmlNode = Nothing
            If TypeOf section.LastChild Is XmlWhitespace Then closing = section.LastChild
            If description <> "" Then
                section.InsertBefore(doc.CreateWhitespace(vbCrLf & "    "), closing)
                section.InsertBefore(doc.CreateComment(" """ & key & """ " & description & " "), closing)
            End If
            section.InsertBefore(doc.CreateWhitespace(vbCrLf & "    "), closing)
            item = doc.CreateElement("add")
            item.SetAttribute("key", key)
            section.InsertBefore(item, closing)
            If closing Is Nothing Then section.AppendChild(doc.CreateWhitespace(vbCrLf & "  "))
        End If
        item.SetAttribute("value", value)
        isChanged = True
    End Sub

    Private Sub Save()
        doc.Save(fileName)
        isChanged = False
    End Sub

End Class

''' <summary>Один ключ раздела: &lt;add key="..." value="..." /&gt;</summary>
Public Class AppSetting
    Public ReadOnly Key As String
    Public ReadOnly Value As String
    Public ReadOnly Description As String

    Public Sub New(ByVal key As String, ByVal value As String, ByVal type As String, ByVal description As String)
        Me.Key = key
        Me.Value = value
        Me.Description = description
    End Sub
End Class
End Namespace
