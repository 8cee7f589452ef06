' Does a caller's part: sets the dialog's fields, shows it and prints what it returns.
' Example.exe <EWSUrl> <UserName> <Password> [SelectedFoldersXML] [OtherMailbox] [single]
Module Example
    Sub Main(ByVal args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: Example.exe <EWSUrl> <UserName> <Password> [SelectedFoldersXML] [OtherMailbox] [single]")
            Environment.Exit(2)
        End If
        Dim dialog As New Email2DBExchange.frmEmail2DBExchange()
        dialog.EWSUrl = args(0)
        dialog.UserName = args(1)
        dialog.Password = args(2)
        If args.Length > 3 Then dialog.SelectedFoldersXML = args(3)
        If args.Length > 4 Then dialog.OtherMailbox = args(4)
        dialog.SingleSelect = args.Length > 5 AndAlso args(5) = "single"
        Console.WriteLine(dialog.ShowDialog().ToString())
        Console.WriteLine(dialog.SelectedFoldersXML)
    End Sub
End Module
