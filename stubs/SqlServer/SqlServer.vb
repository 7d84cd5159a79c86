' Plain stand-in for SQL Server: a small TDS server on 127.0.0.1 that runs each statement on
' SQLite through Mono.Data.Sqlite. Each catalog named at login is the file <data>/<catalog>.db,
' created with AutoSaveFiles.sql on first use, and 人事管理 is attached to every connection under
' that name. It serves only what the library's SqlClient calls use (login without encryption, SQL
' batches, BeginTransaction, Commit and Rollback) and rewrites only the T-SQL forms it sends.
' Start: mono SqlServer.exe <data folder> [port]; the port is 1433 unless given.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Module SqlServer
    Private dataFolder As String
    Private schema As String
    ' Collation sent with each column: Chinese (PRC), LCID 0x0804.
    Private ReadOnly collation As Byte() = {&H4, &H8, &HD0, 0, 0}

    Sub Main(ByVal args() As String)
        dataFolder = Path.GetFullPath(args(0))
        Directory.CreateDirectory(dataFolder)
        schema = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AutoSaveFiles.sql"))
        SqliteFunction.RegisterFunction(GetType(FatherDepartments))
        OpenCatalog("人事管理").Dispose()
        Dim port As Integer = If(args.Length > 1, Integer.Parse(args(1)), 1433)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & ", data in " & dataFolder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Opens the SQLite file of a catalog, creating its tables when the file is new.
    ''' </summary>
    Friend Function OpenCatalog(ByVal catalog As String) As SqliteConnection
        Dim file As String = Path.Combine(dataFolder, catalog & ".db")
        Dim isNew As Boolean = Not IO.File.Exists(file)
        Dim conn As New SqliteConnection("Data Source=" & file)
        conn.Open()
        If isNew Then Execute(conn, schema)
        Return conn
    End Function

    Private Sub Execute(ByVal conn As SqliteConnection, ByVal sql As String)
        Using cmd As New SqliteCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim conn As SqliteConnection = Nothing
        Dim transactionId As Long = 0
        Try
            Do
                Dim type As Integer
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                        Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7: the catalog is at the offset and length pair at byte 68
                        Dim catalog As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), 2 * BitConverter.ToUInt16(message, 70))
                        conn = OpenCatalog(catalog)
                        Execute(conn, "ATTACH DATABASE '" & Path.Combine(dataFolder, "人事管理.db").Replace("'", "''") & "' AS [人事管理]")
                        Send(stream, LoginAck())
                    Case &H1 ' SQL batch after its ALL_HEADERS
                        Dim headers As Integer = BitConverter.ToInt32(message, 0)
                        Send(stream, Batch(conn, Encoding.Unicode.GetString(message, headers, message.Length - headers)))
                    Case &HE ' transaction manager request: 5 begin, 7 commit, 8 rollback
                        Dim request As Integer = BitConverter.ToUInt16(message, BitConverter.ToInt32(message, 0))
                        If request = 5 Then transactionId += 1
                        Send(stream, Transaction(conn, request, BitConverter.GetBytes(transactionId)))
                End Select
            Loop
        Catch ex As IOException
        Finally
            If conn IsNot Nothing Then conn.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message and returns their joined payload, or Nothing at the end
    ''' of the stream. Status bit 1 marks a message's last packet.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Integer) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header, 8) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body, body.Length) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result (type 4) in packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0, packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And &HFF, 0, 0, packetId And &HFF, 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = payload.Length
    End Sub

    Private Function LoginAck() As Byte()
        Dim ms As New MemoryStream(), w As New BinaryWriter(ms)
        Dim name As String = "SQL Server stand-in"
        w.Write(CByte(&HAD))
        w.Write(CShort(1 + 4 + 1 + 2 * name.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarchar(w, name)
        w.Write(New Byte() {15, 0, 7, &HD0})
        Done(w, 0, 0)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Runs one batch: a result set with its column names, or the row count of a change. An
    ''' SQLite error goes back as an SQL Server error of class 16.
    ''' </summary>
    Private Function Batch(ByVal conn As SqliteConnection, ByVal sql As String) As Byte()
        Dim ms As New MemoryStream(), w As New BinaryWriter(ms)
        Try
            Dim columns As New List(Of String), rows As New List(Of Object())
            Dim affected As Integer
            Using cmd As New SqliteCommand(Rewrite(sql), conn)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To reader.FieldCount - 1
                        columns.Add(reader.GetName(i))
                    Next
                    Do While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    Loop
                    reader.Close()
                    affected = reader.RecordsAffected
                End Using
            End Using
            If columns.Count = 0 Then
                Done(w, &H10, Math.Max(affected, 0))
                Return ms.ToArray()
            End If
            w.Write(CByte(&H81))
            w.Write(CShort(columns.Count))
            For Each column As String In columns
                w.Write(0) ' user type
                w.Write(CShort(1)) ' nullable
                w.Write(CByte(&HE7)) ' NVARCHAR, 8000 bytes at most
                w.Write(CShort(8000))
                w.Write(collation)
                BVarchar(w, column)
            Next
            For Each values As Object() In rows
                w.Write(CByte(&HD1))
                For Each value As Object In values
                    If IsDBNull(value) Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        If TypeOf value Is DateTime Then value = CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
                        Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        w.Write(CShort(text.Length))
                        w.Write(text)
                    End If
                Next
            Next
            Done(w, &H10, rows.Count)
        Catch ex As Exception
            ms.SetLength(0)
            Dim server As String = "127.0.0.1"
            w.Write(CByte(&HAA))
            w.Write(CShort(4 + 1 + 1 + 2 + 2 * ex.Message.Length + 1 + 2 * server.Length + 1 + 4))
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length))
            w.Write(Encoding.Unicode.GetBytes(ex.Message))
            BVarchar(w, server)
            BVarchar(w, "")
            w.Write(1)
            Done(w, 2, 0)
        End Try
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Begins, commits or rolls back the SQLite transaction, and answers with the ENVCHANGE that
    ''' carries the transaction's descriptor.
    ''' </summary>
    Private Function Transaction(ByVal conn As SqliteConnection, ByVal request As Integer, ByVal descriptor As Byte()) As Byte()
        Dim ms As New MemoryStream(), w As New BinaryWriter(ms)
        Try
            Execute(conn, If(request = 5, "begin", If(request = 7, "commit", "rollback")))
        Catch ex As SqliteException
        End Try
        w.Write(CByte(&HE3))
        w.Write(CShort(11))
        If request = 5 Then
            w.Write(New Byte() {8, 8})
            w.Write(descriptor)
            w.Write(CByte(0))
        Else
            w.Write(New Byte() {If(request = 7, 9, 10), 0, 8})
            w.Write(descriptor)
        End If
        Done(w, 0, 0)
        Return ms.ToArray()
    End Function

    Private Sub BVarchar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal status As Integer, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(CShort(status))
        w.Write(CShort(0))
        w.Write(count)
    End Sub

    ''' <summary>
    ''' Rewrites the T-SQL forms that the library sends into SQLite: the begin declare @v … set
    ''' @v=… … end batch, getdate(), convert(varchar(n), x, 20), dateadd(day, n, x),
    ''' [db].dbo.[name] and dbo.[name]. Times are text yyyy-MM-dd HH:mm:ss, as style 20 gives.
    ''' </summary>
    Private Function Rewrite(ByVal sql As String) As String
        Const term As String = "(\w+\([^()]*\)|[^(),]+)"
        Dim options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim m As Match = Regex.Match(sql, "^\s*begin\s+declare\s+@(\w+)\s+\w+\s+set\s+@\1\s*=\s*(.+?)\s+(select\s.*?)\s*end\s*$", options)
        If m.Success Then sql = m.Groups(3).Value.Replace("@" & m.Groups(1).Value, "(" & m.Groups(2).Value & ")")
        sql = Regex.Replace(sql, "getdate\(\)", "datetime('now','localtime')", options)
        sql = Regex.Replace(sql, "convert\(\s*varchar\((\d+)\),\s*" & term & ",\s*20\s*\)", "substr($2,1,$1)", options)
        sql = Regex.Replace(sql, "dateadd\(\s*day\s*,\s*" & term & ",\s*" & term & "\)", "datetime($2,($1)||' days')", options)
        ' The function is served in every catalog, so its catalog is dropped; a table keeps it.
        sql = Regex.Replace(sql, "(\[[^\]]+\]\.)?dbo\.\[(TELLEVAN_fn_GetFatherDepartments_ByCode)\]", "$2", options)
        Return Regex.Replace(sql, "(\[[^\]]+\]\.)?dbo\.", "$1", options)
    End Function
End Module

''' <summary>
''' TELLEVAN_fn_GetFatherDepartments_ByCode(code): the codes on the path from the top of 人事管理's
''' department tree down to the given code, comma-separated.
''' </summary>
<SqliteFunction(Name:="TELLEVAN_fn_GetFatherDepartments_ByCode", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FatherDepartments
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim path As String = Convert.ToString(args(0))
        Dim code As Object = args(0)
        Using conn As SqliteConnection = OpenCatalog("人事管理"), cmd As New SqliteCommand("select 上级节点编号 from 公司部门表 where 当前节点编号=@code", conn)
            Do
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@code", code)
                code = cmd.ExecuteScalar()
                If code Is Nothing OrElse IsDBNull(code) OrElse code.ToString() = "" Then Exit Do
                path = code.ToString() & "," & path
            Loop
        End Using
        Return path
    End Function
End Class
