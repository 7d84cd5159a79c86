' Does the host ERP program's part: creates AutoSaveFile with the settings from App.config and
' calls the job named by the arguments (see README.md).
Imports AutoSaveFiles
Module Program
    Sub Main(ByVal args() As String)
        ' Each job name below reads args(1) except auto, so a job given without its argument ends
        ' in the Catch and prints the index error's message. A name that matches no Case prints
        ' nothing.
        Dim archive As New AutoSaveFile(Data.Server, Data.DataBase, Data.UserName, Data.Password, Data.Timeout)
        Try
            Select Case args(0)
                Case "needsave"
                    Console.WriteLine("SetNeedSave: " & archive.SetNeedSave(args(1), "0", "example"))
                Case "manual"
                    Dim files As New DataTable()
                    ' These are the same four columns that the tests pass to SaveFile_Manual. Each
                    ' row holds the job number, a folder and a file name, and "example" in IFQ07.
                    For Each column As String In {"IFQ02", "IFQ03", "IFQ04", "IFQ07"}
                        files.Columns.Add(column)
                    Next
                    ' The arguments after the job number are read as folder and file pairs. For
                    ' "manual B1 F1 a.pdf F2 b.pdf", Length is 6, so i takes 2 and 4 and two rows
                    ' are added. An unpaired last argument is dropped because the loop stops at
                    ' Length - 2.
                    For i As Integer = 2 To args.Length - 2 Step 2
                        files.Rows.Add(args(1), args(i), args(i + 1), "example")
                    Next
                    Console.WriteLine("SaveFile_Manual: " & archive.SaveFile_Manual(args(1), files, "0", "example"))
                Case "auto"
                    archive.SaveFile_Auto()
                    Console.WriteLine("SaveFile_Auto done")
                Case "query"
                    Dim table As DataTable = Data.GetDataTable(args(1))
                    ' GetDataTable gives Nothing for a statement that returns no result set, such
                    ' as an update.
                    If table Is Nothing Then
                        Console.WriteLine("no result set")
                    Else
                        For Each row As DataRow In table.Rows
                            Console.WriteLine(String.Join(" | ", row.ItemArray))
                        Next
                        ' GetOneResult runs the statement a second time, so a changing query can
                        ' disagree with the rows printed above.
                        Console.WriteLine(table.Rows.Count & " row(s); first value: " & Data.GetOneResult(args(1)))
                    End If
                Case "exec"
                    ' With one statement the single form is used. With more, every argument after
                    ' the job name goes to the String() form, which runs them together.
                    If args.Length = 2 Then
                        Console.WriteLine("ExecuteNoneQuery: " & Data.ExecuteNoneQuery(args(1)))
                    Else
                        Console.WriteLine("ExecuteNoneQueryMulti: " & Data.ExecuteNoneQueryMulti(args.Skip(1).ToArray()))
                    End If
                Case "cmd"
                    ' The brackets show when standard error is empty, which is what a successful
                    ' command gives.
                    Console.WriteLine("SendCMD standard error: [" & Data.SendCMD(args(1)) & "]")
                Case "dept"
                    Console.WriteLine("GetFatherDepartments_ByCode: " & Data.GetFatherDepartments_ByCode(args(1)))
            End Select
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
        End Try
    End Sub
End Module
