' Does the spreadsheet's part: creates Mail once through IMail and, for each line of standard
' input, makes the call that a macro would and prints what comes back:
' send|recipient|subject|body|attachmentPath|True, accounts, logout, log.
Module Program
    Sub Main()
        Dim mail As IMail = New Mail()
        Dim line = Console.ReadLine()
        Do Until line Is Nothing
            Dim fields = line.Split("|"c)
            Try
                Select Case fields(0)
                    Case "send"
                        Console.WriteLine($"{mail.SendMail(fields(1), fields(2), fields(3), fields(4), CBool(fields(5)))} {mail.LastUserEmail}")
                    Case "accounts"
                        Console.Write(mail.AvailableAccounts)
                    Case "logout"
                        mail.Logout()
                        Console.Write(mail.LastLog)
                    Case "log"
                        Console.Write(mail.LastLog)
                End Select
            Catch ex As COMException
                Console.WriteLine(ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub
End Module
