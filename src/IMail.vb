' Declares the dual COM interface through which COM clients send mail, sign out, and read the last
' log and the cached account list.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<Guid("19ae55ed-f2a4-4a95-a1e3-7e52036a5c86")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IMail

    ReadOnly Property LastUserEmail As String
    ReadOnly Property LastLog As String

    Sub Logout()

    '** Verstuur een e-mail
    Function SendMail(recipient As String, subject As String, body As String, attachmentPath As String, saveToSentItems As Boolean) As Boolean

    ReadOnly Property AvailableAccounts As String
End Interface
