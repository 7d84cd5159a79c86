' Test helpers: a new catalog of the SQL Server stand-in for each test, test data put straight into
' its SQLite file in the folder that AUTOSAVE_DATA names, and message boxes closed in-process.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
Friend Module Helpers
    ''' <summary>
    ''' Points the library at a catalog of the stand-in, new unless named, as a host does.
    ''' </summary>
    Function NewCatalog(Optional ByVal catalog As String = Nothing) As AutoSaveFile
        Dim archive As New AutoSaveFile("127.0.0.1", If(catalog, "t" & Guid.NewGuid().ToString("N")), "sa", "test", 30)
        Data.GetOneResult("select 1")
        Return archive
    End Function

    ''' <summary>
    ''' Runs sql with the values @p0, @p1, … on the current catalog's SQLite file, with 人事管理
    ''' attached, and returns its rows.
    ''' </summary>
    Function Sqlite(ByVal sql As String, ParamArray values() As Object) As DataTable
        Dim folder As String = Environment.GetEnvironmentVariable("AUTOSAVE_DATA")
        Using conn As New SqliteConnection("Data Source=" & Path.Combine(folder, Data.DataBase & ".db")), cmd As New SqliteCommand("ATTACH DATABASE @file AS [人事管理]", conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@file", Path.Combine(folder, "人事管理.db"))
            cmd.ExecuteNonQuery()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable()
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Function Column(ByVal table As DataTable, ByVal index As Integer) As Object()
        Return table.Rows.Cast(Of DataRow)().Select(Function(row) row(index)).ToArray()
    End Function

    ''' <summary>
    ''' Runs action, closing each message box that it shows, and returns the boxes' texts.
    ''' </summary>
    Function MessageBoxes(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer()
        timer.Interval = 100
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       texts.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Stop()
        Return texts
    End Function
End Module
