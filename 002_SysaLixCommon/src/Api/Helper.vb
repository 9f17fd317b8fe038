' Wraps Win32 calls for a few file and window tasks: shortening a path to its 8.3 form, copying
' owner, group and DACL security from one file to another, pinning an object to get its address,
' and finding a top-level window by caption. EnumWnd walks the top-level windows through an
' EnumWindows callback that raises WndH for each match. FindWindow hooks its own handler to that
' event, which stores the handle in HwndWindow, then polls the field. Errors and Strings hold
' message text, and Strings supplies the pieces of the exception message built in StrPtr.
Option Explicit On

Imports System.Security.AccessControl
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
Imports SysaLix.Common.Logger

Namespace Api

  Public Class Helper

#Region "Enums"
    ''' <summary>
    ''' Values follow the Win32 SECURITY_INFORMATION flags; CopyFilePerms ORs Owner, Group and DACL
    ''' into one request mask, 1 Or 2 Or 4 = 7.
    ''' </summary>
    Enum SecurityInformation
      Owner = &H1
      Group = &H2
      DACL = &H4
      SACL = &H8
      ProtectedDACL = &H80000000
      ProtectedSACL = &H40000000
      UnprotectedDACL = &H20000000
      UnprotectedSACL = &H10000000
    End Enum

#End Region

#Region "Win32 Constants"
    ''' <summary>
    ''' Win32 last-error codes; CopyFilePerms compares Err.LastDllError with
    ''' ERROR_INSUFFICIENT_BUFFER to recognise the size-probe result.
    ''' </summary>
    Const ERROR_PRIVILEGE_NOT_HELD As Integer = 1314
    Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    Const ERROR_FILE_NOT_FOUND As Integer = 2
    Const ERROR_PATH_NOT_FOUND As Integer = 3
    Const ERROR_INVALID_ACCESS As Integer = 12
    Const ERROR_INVALID_DRIVE As Integer = 15
    Const ERROR_INVALID_PARAMETER As Integer = 87
    Const ERROR_INVALID_NAME As Integer = 123
    Const ERROR_UNKNOWN_REVISION As Integer = 1305
#End Region

#Region "Win32 Declarations"

    '*** файловая система
    Private Declare Function GetShortPathName Lib "kernel32" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer

    Private Const OWNER_SECURITY_INFORMATION As Integer = &H1
    Private Const GROUP_SECURITY_INFORMATION As Integer = &H2
    Private Const DACL_SECURITY_INFORMATION As Integer = &H4
    Private Const SACL_SECURITY_INFORMATION As Integer = &H8

    Declare Unicode Function SetFileSecurityW Lib "advapi32.dll" (ByVal lpFileName As String, ByVal SecurityInformation As Integer, ByRef pSecurityDescriptor As Byte) As Integer

    ''' <summary>
    ''' Passing an array element ByRef hands the native side the buffer start; with nLength 0 the
    ''' call stores the required size in lpnLengthNeeded.
    ''' </summary>
    Declare Unicode Function GetFileSecurityW Lib "advapi32.dll" (ByVal lpFileName As String, ByVal RequestedInformation As Integer, ByRef pSecurityDescriptor As Byte, ByVal nLength As Integer, ByRef lpnLengthNeeded As Integer) As Integer
    Private Declare Function GetVersion Lib "kernel32" () As Integer

    '*** Окна
    <DllImport("User32.DLL")> _
    Public Shared Function GetFocus() As IntPtr
    End Function

    <DllImport("User32.DLL")> _
    Public Shared Function SetFocus(ByVal hwnd As Long) As IntPtr
    End Function

#End Region

    '*** возвращает короткий путь MSDOS
    Public Function GetDosPath(ByVal longPath As String) As String
      Dim strShortPath As String
      Dim lBufSize As Integer
      Dim nullChar As Char
      ' Len gives 0 for Nothing, so the buffer is built even before the null check; for example
      ' "C:\Program Files" (16 chars) gives a 17-char buffer, room for the name plus its
      ' terminator.
      lBufSize = Len(longPath) + 1 ' выделяем память
      ' nullChar is never assigned, so it is Chr(0) and the buffer starts as all nulls. StripPath
      ' relies on this to find where the returned name ends.
      strShortPath = New String(nullChar, lBufSize)
      ' Empty or Nothing input comes back unchanged, with no API call.
      If longPath Is Nothing OrElse longPath = "" Then
        '*** ошибка
        Return longPath
      Else
        Try
          ' The short name is written into strShortPath in place; the returned length is not read,
          ' and StripPath finds the end of the name instead.
          GetShortPathName(longPath, strShortPath, lBufSize) ' возвращается короткое имя 
          GetDosPath = StripPath(strShortPath) ' Вырезка символов

          ' If the API wrote nothing, the buffer is still all nulls, StripPath yields "", and the
          ' original long path is returned as the fallback.
          If GetDosPath = "" Then
            GetDosPath = longPath
          End If

        Catch ex As Exception
          ' Any failure is rethrown with the input path and FixIt.ErrorDetails appended, so the
          ' caller sees which path failed.
          Throw New Exception("Ошибка в Helper.GetDosPath (Преобразование длинного пути в Dos 8.3)" + vbCrLf + _
                              "данные в момент ошибки" + vbCrLf + _
                              "longPath( Длинный поный путь ) = " + longPath.ToString + vbCrLf + _
                              FixIt.ErrorDetails(ex))
        End Try
      End If

    End Function

    '*** возвращает строку до первого нулевого символа
    Private Function StripPath(ByVal mString As String) As String
      ' nullChar is never assigned, so it is Chr(0) and the result is the text before the first null.
      ' With no null present, IndexOf returns -1 and Remove throws.
      Dim strLength As Integer, k As Integer
      Dim nullChar As Char
      ' Example: "ABC" followed by two nulls has IndexOf = 3 and Length = 5, so k = 2 and
      ' Remove(3, 2) leaves "ABC".
      strLength = mString.IndexOf(nullChar)
      k = mString.Length - strLength
      StripPath = mString.Remove(strLength, k)
    End Function

    '*** Копирование прав от источника к получателю
    Public Function CopyFilePerms(ByVal sourceFile As String, ByVal destFile As String) As Boolean
      Dim bytes() As Byte     'буфер безопасности
      Dim bytesNeeded As Integer
      Dim Info As Integer

      ' The source must exist; the destination is only checked for being non-empty, and its
      ' existence is left to SetFileSecurityW.
      If sourceFile Is Nothing OrElse destFile Is Nothing OrElse
        sourceFile = "" OrElse destFile = "" OrElse Not File.Exists(sourceFile) Then
        Return False
      End If

      'Source file
      Try
        ' Windows ME/98/95 не поддерживают и не обрабатывают
        If GetVersion() < &H80000000 Then
          Return True
        End If

        Info = SecurityInformation.DACL Or
                  SecurityInformation.Group Or
                  SecurityInformation.Owner

        ' вычисление требуемого пространства
        If GetFileSecurityW(sourceFile, Info, Nothing, 0, bytesNeeded) = 0 _
          And Err.LastDllError = ERROR_INSUFFICIENT_BUFFER Then
          ' The buffer is exactly bytesNeeded bytes, e.g. 120 needed gives indices 0 to 119.
          ReDim bytes(bytesNeeded - 1)

          ' получение буферного пространства безопасности
          Dim errCode As Integer
          Try
            ' bytesNeeded is passed both as the buffer length and as the out size.
            errCode = GetFileSecurityW(sourceFile, Info, bytes(0), bytesNeeded, bytesNeeded)

            If errCode = 0 Then
              Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
            ' The same Info mask is written back, so owner, group and DACL are applied together;
            ' the result is True only for a nonzero return.
            Return SetFileSecurityW(destFile, Info, bytes(0)) <> 0
          Catch ex As Exception
            ' The inner failure becomes a bare exception, which the outer Catch turns into False,
            ' so after the argument checks every failure reaches the caller as False, not as an
            ' exception.
            Throw New Exception()
          End Try
        End If
      Catch e As Exception
        Return False
      End Try

    End Function

    ''' <summary>
    ''' Pins obj and returns its address; Nothing gives 0.
    ''' </summary>
    Public Function StrPtr(ByVal obj As Object) As IntPtr
      If obj Is Nothing Then
        Return IntPtr.Zero
      End If

      Dim handle As GCHandle

      Try
        ' Alloc with Pinned throws for objects that cannot be pinned, which lands in the Catch
        ' below. The handle is not freed here, which keeps obj fixed so the returned address
        ' remains valid after return.
        handle = GCHandle.Alloc(obj, GCHandleType.Pinned)
        Dim ptr As IntPtr = handle.AddrOfPinnedObject()
        Return ptr

      Catch ex As Exception
        Dim MethodName As String = MethodBase.GetCurrentMethod().Name
        ' The message is assembled from the Strings fields plus obj.ToString.
        Throw New Exception(Strings.ErrorIn + MethodName + " " + Strings.TTStrPtr + vbCrLf + Strings.ErrorDetails + _
                            "obj( Объект, для которго требуется найти указательDescription_missing ) = " + obj.ToString + vbCrLf + _
                            FixIt.ErrorDetails(ex))
      End Try

    End Function

  End Class

  Public Class EnumWnd

    '*** Constant Declarations		
    Private Const WM_GETTEXT As Integer = &HD
    ''' <summary>
    ''' Size in characters of the shared text buffer winText and the wParam limit sent with
    ''' WM_GETTEXT.
    ''' </summary>
    Private Const TXT_LEN As Integer = 256
    '*** Delegate Declarations		
    Private Delegate Function CallBack(ByVal hwnd As IntPtr, ByVal lParam As Integer) As Boolean
    '*** API Declarations	
    Private Declare Function EnumWindows Lib "User32" (ByVal lpEnumFunc As CallBack, ByVal lParam As Integer) As Integer

    <DllImport("User32.dll")> _
    Public Shared Function GetParent(ByVal hWnd As System.IntPtr) As System.IntPtr
    End Function

    '*** www.devasp.com/net/articles/display/227.html
    '*** http://www.osix.net/modules/article/?id=811
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)> _
    Public Shared Function SendMessage2(ByVal hWnd As System.IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Boolean
    End Function

    Private Declare Function URLDownloadToFile Lib "urlmon" Alias "URLDownloadToFileA" (ByVal pCaller As Long, ByVal szURL As String, ByVal szFileName As String, ByVal dwReserved As Long, ByVal lpfnCB As Long) As Long

    ' Variable Declarations 		
    Private winText As String = String.Empty.PadLeft(TXT_LEN)
    ''' <summary>
    ''' An empty caption makes retHndW report every window; otherwise only windows whose text equals
    ''' it.
    ''' </summary>
    Public caption As String   '//We will search for this caption of a window
    Public HwndWindow As IntPtr
    Public WindowText As String

    '****** Custom Event	
    Public Event WndH(ByVal hWnd As IntPtr, ByVal message As String)

    Public Sub GetWindows()
      ' EnumWindows runs the retHndW callback for each top-level window before it returns, so all
      ' WndH events have fired by the next line of the caller.
      EnumWindows(AddressOf retHndW, 0)
    End Sub

    ''' <summary>
    ''' Always returns True, so enumeration never stops early; with several matches, the last one
    ''' raised overwrites HwndWindow in FindWnds.
    ''' </summary>
    Private Function retHndW(ByVal hwnd As IntPtr, ByVal lParam As Integer) As Boolean

      If caption = "" Then
        RaiseEvent WndH(hwnd, GetWindowText(hwnd))
      Else
        If GetWindowText(hwnd) = caption Then
          RaiseEvent WndH(hwnd, GetWindowText(hwnd))
        End If
      End If
      Return True
    End Function

    Public Function GetWindowText(ByVal hwnd As IntPtr) As String
      Try
        ' winText is one padded buffer reused by every call rather than a fresh string per window.
        SendMessage2(hwnd, WM_GETTEXT, TXT_LEN, winText)
        If Not (winText = "") Then

          ' The text is cut at the first null; if there is none, IndexOf gives -1, Substring
          ' throws, and the Catch returns "".
          Return winText.Substring(0, winText.IndexOf(ControlChars.NullChar))
        Else
          Return ""
        End If
      Catch
        Return ""
      End Try
    End Function

    Public Function FindWindow(ByVal title As String) As IntPtr
      AddHandler WndH, AddressOf FindWnds
      ' HwndWindow is reset first so a handle left from an earlier search cannot be returned.
      HwndWindow = IntPtr.Zero
      caption = title
      GetWindows()
      Dim i As Integer = 0
      ' Polls at most 256 times with 10 ms sleeps, about 2.56 s; if nothing was found, the
      ' function ends returning IntPtr.Zero by default.
      Do
        Thread.Sleep(10)
        If Not (HwndWindow.ToString() = "0") Then
          Return HwndWindow
        End If
        i = i + 1
      Loop While (i < 256)
    End Function

    ''' <summary>
    ''' Stores both the handle and its text, so after FindWindow the caller can read WindowText as
    ''' well.
    ''' </summary>
    Private Sub FindWnds(ByVal hwnd As IntPtr, ByVal message As String)
      HwndWindow = hwnd
      WindowText = GetWindowText(hwnd)
    End Sub

  End Class

  '*** табличка ошибок методов модуля
  Public Class Errors
    Public GetDosPath_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
    Friend Shared StrPtr_1 As String = "ваше_описание_ошибки"
    Friend Shared CopySecurity_1 As String = "ваше_описание_ошибки"
    '*** при необходимости необходимо увеличивать кол-во таких строк и соответствующих методов в стринге
  End Class

  '*** табличка ошибок методов модуля
  Public Class Strings
    ''' <summary>
    ''' Pieces that StrPtr concatenates into its exception message.
    ''' </summary>
    Friend Shared ErrorIn As String = "Ошибка в "
    Friend Shared Errors As String = "Ошибка! "
    Friend Shared ErrorDetails As String = "данные в момент ошибки"
    Friend Shared TTStrPtr As String = "Получит указатель объекта в памити"
    Friend Shared TTCopySecurity As String = "Копирование прав от источника к получателю"
  End Class

End Namespace
