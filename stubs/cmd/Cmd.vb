' Stand-in for the Windows command processor (cmd.exe). It reads lines until "exit". "net use"
' lines, the only commands the library sends, report success as net does: there is no share to
' connect or remove here. Any other command gets cmd's error on standard error.
Module Cmd
    Sub Main()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing OrElse line.Trim().ToLower() = "exit"
            Dim command As String = line.Trim()
            If command.ToLower().StartsWith("net use") Then
                Console.WriteLine("The command completed successfully.")
            ElseIf command <> "" Then
                Console.Error.WriteLine("'" & command.Split(" "c)(0) & "' is not recognized as an internal or external command,")
                Console.Error.WriteLine("operable program or batch file.")
            End If
            line = Console.ReadLine()
        Loop
    End Sub
End Module
