' Shared error-message prefixes for reporting, and plain holders for a mail message's envelope
' fields and its attachments.
Namespace XML
   Public Class Errors
      ''' <summary>
      ''' Friend Shared fields are writable and visible only inside this assembly, so code there can
      ''' change these prefixes for every caller at once.
      ''' </summary>
      Friend Shared GeneralErrors As String = "Ошибка! "
      Friend Shared DataErrors As String = "Ошибка в данных! "
   End Class
   Public Class Strings
      Friend Shared ErrorIn As String = "Ошибка в "
      Friend Shared Errors As String = "Ошибка! "
      Friend Shared ErrorDetails As String = "данные в момент ошибки"
   End Class
End Namespace
Public Class MailEnvelop
   Public id As String
   Public [date] As Date
   Public From As String
   Public subject As String
   Public unread As Boolean
   Public atts As Integer
End Class

Public Class MailAttach
   Public position As Integer
   Public path, name As String
End Class
