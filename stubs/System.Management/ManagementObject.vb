' Part of the stand-in for Windows' WMI (see ManagementObjectSearcher.vb).

''' <summary>
''' One instance of a WMI class: its properties by name and its path.
''' </summary>
Public Class ManagementObject
   Private ReadOnly props As Dictionary(Of String, Object)

   Friend Sub New(ByVal path As String, ByVal props As Dictionary(Of String, Object))
      Me.Path = path
      Me.props = props
   End Sub

   Public ReadOnly Property Path As String

   Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
      Get
         If Not props.ContainsKey(propertyName) Then Throw New ManagementException("Not found")
         Return props(propertyName)
      End Get
   End Property
End Class

''' <summary>
''' The instances that a query found.
''' </summary>
Public Class ManagementObjectCollection
   Private ReadOnly items As List(Of ManagementObject)

   Friend Sub New(ByVal items As List(Of ManagementObject))
      Me.items = items
   End Sub

   Public Function GetEnumerator() As ManagementObjectEnumerator
      Return New ManagementObjectEnumerator(items)
   End Function

   Public Class ManagementObjectEnumerator
      Private ReadOnly items As List(Of ManagementObject)
      Private index As Integer = -1

      Friend Sub New(ByVal items As List(Of ManagementObject))
         Me.items = items
      End Sub

      ''' <summary>
      ''' Nothing before the first MoveNext and after the last instance.
      ''' </summary>
      Public ReadOnly Property Current As ManagementObject
         Get
            If index < 0 OrElse index >= items.Count Then Return Nothing
            Return items(index)
         End Get
      End Property

      Public Function MoveNext() As Boolean
         If index < items.Count Then index += 1
         Return index < items.Count
      End Function

      Public Sub Reset()
         index = -1
      End Sub
   End Class
End Class

Public Class ManagementException
   Inherits Exception

   Public Sub New(ByVal message As String)
      MyBase.New(message)
   End Sub
End Class
