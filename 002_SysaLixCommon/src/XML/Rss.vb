Option Strict On
Option Explicit On

Imports System.Xml

Namespace XML
''' <summary>
''' Лента RSS 2.0: элементы, добавленные через AddItem, дописываются в файл ленты методом AddToRssFile.
''' </summary>
Public Class Rss
    ''' <summary>
    ''' The channel title, link and description are written only when AddToRssFile creates a new
    ''' file. An existing file keeps its own channel header.
    ''' </summary>
    Private ReadOnly title As String
    Private ReadOnly link As String
    Private ReadOnly description As String
    Private ReadOnly items As New List(Of RssItem)

    ''' <param name="fileName">Файл ленты; запись - в файл, названный в AddToRssFile</param>
    ''' <param name="title">Заголовок канала</param>
    ''' <param name="link">Ссылка канала</param>
    ''' <param name="description">Описание канала</param>
    Public Sub New(ByVal fileName As String, ByVal title As String, ByVal link As String, ByVal description As String)
        Me.title = title
        Me.link = link
        Me.description = description
    End Sub

    ''' <param name="isPermaLink">Guid элемента - постоянная ссылка</param>
    Public Function AddItem(ByVal title As String, ByVal link As String, ByVal isPermaLink As Boolean) As RssItem
        ' The item is returned so the caller can set Description, Author, PubDate and Guid. It
        ' stays pending until AddToRssFile writes it.
        Dim item As New RssItem(title, link, isPermaLink)
        items.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' Дописать элементы в конец файла ленты (файл создаётся, если его нет); пока файл больше size
    ''' байт, удаляются самые старые элементы, последний элемент остаётся.
    ''' </summary>
    Public Sub AddToRssFile(ByVal fileName As String, ByVal size As Integer)
        Dim doc As New XmlDocument
        If System.IO.File.Exists(fileName) Then
            doc.Load(fileName)
        Else
            doc.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><rss version=""2.0""><channel /></rss>")
            Dim channelNew As XmlNode = doc.SelectSingleNode("rss/channel")
            AddText(channelNew, "title", title)
            AddText(channelNew, "link", link)
            AddText(channelNew, "description", description)
        End If
        ' An existing file must contain rss/channel. Otherwise channel is Nothing and the first
        ' append below throws, and the error is not caught here.
        Dim channel As XmlNode = doc.SelectSingleNode("rss/channel")
        For Each item As RssItem In items
            ' New items are appended after the existing ones, so the file stays ordered oldest
            ' first.
            Dim node As XmlNode = channel.AppendChild(doc.CreateElement("item"))
            AddText(node, "title", item.Title)
            AddText(node, "link", item.Link)
            AddText(node, "description", item.Description)
            AddText(node, "author", item.Author)
            AddText(node, "pubDate", item.PubDate)
            ' A guid element is written only when Guid is set. Boolean.ToString gives "True" or
            ' "False", and it is lowered to "true" or "false".
            If item.Guid <> "" Then
                DirectCast(AddText(node, "guid", item.Guid), XmlElement).SetAttribute("isPermaLink", item.IsPermaLink.ToString.ToLower)
            End If
        Next
        ' The file is saved first so that its length on disk can be measured.
        doc.Save(fileName)
        ' Each pass removes the first, oldest item and saves again to measure the new length. For
        ' example, with size 1000 and three items in a 1500-byte file, about 400 bytes each, one
        ' removal leaves about 1100 bytes and a second leaves about 700, which ends the loop. A
        ' lone item larger than size is always kept.
        Do While New System.IO.FileInfo(fileName).Length > size AndAlso channel.SelectNodes("item").Count > 1
            channel.RemoveChild(channel.SelectSingleNode("item"))
            doc.Save(fileName)
        Loop
        ' Clearing the pending items stops a second call from appending the same items again.
        items.Clear()
    End Sub

    ''' <summary>
    ''' The new node is returned so the caller can add attributes, as is done for guid.
    ''' </summary>
    Private Shared Function AddText(ByVal parent As XmlNode, ByVal name As String, ByVal text As String) As XmlNode
        Dim node As XmlNode = parent.AppendChild(parent.OwnerDocument.CreateElement(name))
        node.InnerText = text
        Return node
    End Function
End Class

''' <summary>Элемент ленты RSS</summary>
Public Class RssItem
    Public ReadOnly Title As String
    Public ReadOnly Link As String
    Public ReadOnly IsPermaLink As Boolean
    ''' <summary>
    ''' These fields default to "", so every item writes its description, author and pubDate
    ''' elements, empty when unset. Guid is written only when set.
    ''' </summary>
    Public Description As String = ""
    Public Author As String = ""
    Public PubDate As String = ""
    Public Guid As String = ""

    Public Sub New(ByVal title As String, ByVal link As String, ByVal isPermaLink As Boolean)
        Me.Title = title
        Me.Link = link
        Me.IsPermaLink = isPermaLink
    End Sub
End Class
End Namespace
