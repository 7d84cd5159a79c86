' Wraps SQL Server access in shared members. Connection settings are read from appSettings on
' first get unless a setter ran first, and ConnectionString is rebuilt from them on each read.
' Each method that runs SQL opens its own connection, uses Timeout as the command timeout and
' closes the connection in Finally. On failure it rethrows a plain Exception whose message joins
' the error text, the connection string and the SQL. The ExecuteNoneQueryMulti overloads run their
' statements in one transaction and commit only when all of them succeed.
Imports System.Configuration
Imports System.Data.SqlClient
Public Class Data
#Region "连接字符串"
    '获取注册信息 --
    Private Shared m_server As String
    Private Shared m_dataBase As String
    Private Shared m_username As String
    Private Shared m_password As String
    ''' <summary>
    ''' Zero also means unloaded, so setting Timeout to 0 makes the next get reparse DB_Timeout.
    ''' </summary>
    Private Shared m_timeout As Integer = 0
    Public Shared Property DataBase() As String
        Get
            If m_dataBase Is Nothing Then
                ' A missing key leaves the field Nothing, so the lookup is repeated on every get.
                m_dataBase = ConfigurationSettings.AppSettings("DB_Catalog")
            End If
            Return m_dataBase
        End Get
        Set(ByVal value As String)
            ' A set value takes precedence over configuration; setting Nothing makes the next get
            ' reread DB_Catalog.
            m_dataBase = value
        End Set
    End Property
    Public Shared Property Server() As String
        Get
            If m_server Is Nothing Then
                m_server = ConfigurationSettings.AppSettings("DB_Server")
            End If
            Return m_server
        End Get
        Set(ByVal value As String)
            m_server = value
        End Set
    End Property
    Public Shared Property UserName() As String
        Get
            If m_username Is Nothing Then
                m_username = ConfigurationSettings.AppSettings("DB_UserName")
            End If
            Return m_username
        End Get
        Set(ByVal value As String)
            m_username = value
        End Set
    End Property
    Public Shared Property Password() As String
        Get
            If m_password Is Nothing Then
                m_password = ConfigurationSettings.AppSettings("DB_Password")
            End If
            Return m_password
        End Get
        Set(ByVal value As String)
            m_password = value
        End Set
    End Property
    Public Shared Property Timeout() As Integer
        Get
            If m_timeout = 0 Then _
                m_timeout = Integer.Parse(ConfigurationSettings.AppSettings("DB_Timeout"))
            Return m_timeout
        End Get
        Set(ByVal value As Integer)
            m_timeout = value
        End Set
    End Property
    '数据库的链接字符串--
    Public Shared ReadOnly Property ConnectionString() As String
        Get
            ' Because the string is rebuilt on each read, setter changes apply to the next
            ' connection. Example: user u, password p, catalog d, server s and timeout 30 give
            ' "...User ID=u;Password=p;Initial Catalog=d;Data Source=s;Connect Timeout=30". The
            ' same seconds value also serves as the command timeout.
            Return String.Concat( _
                 "Persist Security Info=False;Integrated Security=False;User ID=", _
                UserName, ";Password=", Password, _
                ";Initial Catalog=", DataBase, _
                ";Data Source=", Server, ";Connect Timeout=", Timeout.ToString)
        End Get
    End Property
#End Region
    '返回数据集
    Public Shared Function GetDataSet(ByVal sql As String) As DataSet
        Dim ds As DataSet = Nothing
        Dim conn As SqlConnection = New SqlConnection
        conn.ConnectionString = ConnectionString
        ' Fill executes whatever statement the text holds, and only result sets become tables.
        Dim da As New SqlDataAdapter(sql, conn)  'select 跟Update,Delete,Insert都可以
        da.SelectCommand.CommandTimeout = Timeout
        Try
            conn.Open()
            ds = New DataSet
            da.Fill(ds)
        Catch e As Exception
            ' The original exception is not attached as InnerException; callers get only its
            ' message, the connection string and the SQL, separated by commas.
            Throw New Exception(e.Message & "," & ConnectionString & "," & sql)
        Finally
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try
        ' The DataSet exists before Fill runs and failures throw, so this never returns Nothing.
        Return ds
    End Function
    '返回一个数据表
    Public Shared Function GetDataTable(ByVal sql As String) As System.Data.DataTable
        Dim ds As DataSet
        Dim dt As DataTable = Nothing
        ds = GetDataSet(sql)
        ' A statement with no result set (an UPDATE, for example) leaves zero tables, so the
        ' result is Nothing; when there are several result sets only the first is returned.
        If ds.Tables.Count > 0 Then dt = ds.Tables(0)
        Return dt
    End Function
    '返回一个字符串值
    Public Shared Function GetOneResult(ByVal sql As String) As String
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim ols As Object
        Dim str As String = ""
        conn = New SqlConnection
        conn.ConnectionString = ConnectionString
        cmd = conn.CreateCommand
        cmd.CommandText = sql
        cmd.CommandTimeout = Timeout
        Try
            conn.Open()
            ols = cmd.ExecuteScalar
            ' ExecuteScalar returns Nothing when there are no rows, and a SQL NULL arrives as
            ' DBNull, whose ToString is empty, so both cases yield "". Only the first column of
            ' the first row is read.
            If ols Is Nothing Then
                str = ""
            Else
                str = ols.ToString
            End If
        Catch e As Exception
            Throw New Exception(e.Message & "," & ConnectionString & "," & sql)
        Finally
            If conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return str
    End Function
    '执行一条sql语句
    Public Shared Function ExecuteNoneQuery(ByVal sql As String) As Boolean
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim b As Boolean = False
        conn = New SqlConnection
        conn.ConnectionString = ConnectionString
        cmd = conn.CreateCommand
        cmd.CommandTimeout = Timeout
        cmd.CommandText = sql
        Try
            conn.Open()
            cmd.ExecuteNonQuery()
            ' Set only after the statement completes; since failures throw, the function returns
            ' True or raises and never returns False.
            b = True
        Catch e As Exception
            Throw New Exception(e.Message & "," & ConnectionString & "," & sql)
        Finally
            If conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return b
    End Function
    '执行一组sql语句
    Public Shared Function ExecuteNoneQueryMulti(ByVal sqlArray As System.Collections.ArrayList) As Boolean
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim b As Boolean = False
        conn = New SqlConnection
        conn.ConnectionString = ConnectionString
        cmd = conn.CreateCommand
        cmd.CommandTimeout = Timeout
        Try
            conn.Open()
            ' The transaction must be assigned to the command, because SqlCommand will not execute
            ' on a connection with a pending local transaction unless it is enlisted.
            cmd.Transaction = conn.BeginTransaction
            ' An empty list skips the loop and commits an empty transaction, so the result is
            ' True.
            For i As Integer = 0 To sqlArray.Count - 1
                ' Items run in list order as their ToString text.
                cmd.CommandText = sqlArray(i).ToString
                cmd.ExecuteNonQuery()
            Next
            cmd.Transaction.Commit()
            b = True
        Catch e As Exception
            ' Transaction is Nothing if Open or BeginTransaction failed; otherwise all statements
            ' run so far are undone. CommandText in the message is the statement that failed, or
            ' the last one run if Commit failed.
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
            Throw New Exception(e.Message & "," & ConnectionString & "," & cmd.CommandText)
        Finally
            If conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return b
    End Function
    '执行一组sql语句
    Public Shared Function ExecuteNoneQueryMulti(ByVal ht As System.Collections.Hashtable) As Boolean
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim b As Boolean = False
        conn = New SqlConnection
        conn.ConnectionString = ConnectionString
        cmd = conn.CreateCommand
        cmd.CommandTimeout = Timeout
        Try
            conn.Open()
            cmd.Transaction = conn.BeginTransaction
            ' Hashtable enumeration order is not insertion order, so statements run in an
            ' unspecified order; keys are ignored and only values are executed.
            For Each de As DictionaryEntry In ht
                ' Convert.ToString turns a Nothing value into an empty string, and empty command
                ' text makes ExecuteNonQuery throw, which rolls back the batch.
                cmd.CommandText = "" & Convert.ToString(de.Value)
                cmd.ExecuteNonQuery()
            Next
            cmd.Transaction.Commit()
            b = True
        Catch e As Exception
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
            Throw New Exception(e.Message & "," & ConnectionString & "," & cmd.CommandText)
        Finally
            If conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return b
    End Function
    '执行一组sql语句
    Public Shared Function ExecuteNoneQueryMulti(ByVal ParamArray sqls() As String) As Boolean
        Dim lastIndex As Integer = sqls.Length - 1
        Dim b As Boolean = False
        ' With no arguments lastIndex is -1, so no connection is opened and the result is False,
        ' unlike the ArrayList overload, which returns True for an empty list.
        If lastIndex > -1 Then
            Dim cmd As SqlCommand
            Dim conn As SqlConnection
            conn = New SqlConnection
            conn.ConnectionString = ConnectionString
            cmd = conn.CreateCommand
            cmd.CommandTimeout = Timeout
            Try
                conn.Open()
                cmd.Transaction = conn.BeginTransaction
                For i As Integer = 0 To lastIndex
                    cmd.CommandText = sqls(i)
                    cmd.ExecuteNonQuery()
                Next
                cmd.Transaction.Commit()
                b = True
            Catch e As Exception
                If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
                Throw New Exception(e.Message & "," & ConnectionString & "," & cmd.CommandText)
            Finally
                If conn.State = ConnectionState.Open Then conn.Close()
            End Try
        End If
        Return b
    End Function
    ''' <summary>
    ''' The command goes to a hidden cmd.exe through redirected input; the return value is whatever
    ''' the shell wrote to standard error, and "" when it wrote nothing.
    ''' </summary>
    Public Shared Function SendCMD(ByVal commandText As String) As String
        Dim myProcess As New System.Diagnostics.Process
        myProcess.StartInfo.FileName = "cmd.exe"
        ' 关闭Shell的使用
        myProcess.StartInfo.UseShellExecute = False
        '重定向标准输入
        myProcess.StartInfo.RedirectStandardInput = True
        '重定向标准输出
        myProcess.StartInfo.RedirectStandardOutput = True
        myProcess.StartInfo.RedirectStandardError = True
        '设置命令窗口不显示
        myProcess.StartInfo.CreateNoWindow = True
        myProcess.Start()
        myProcess.StandardInput.WriteLine(commandText)
        ' Without exit the shell keeps waiting for input and neither stream reaches its end.
        myProcess.StandardInput.WriteLine("exit")
        ' Standard error is read while standard output is, so the shell is left waiting to write
        ' neither. Standard output is then discarded.
        Dim errTask As System.Threading.Tasks.Task(Of String) = myProcess.StandardError.ReadToEndAsync()
        myProcess.StandardOutput.ReadToEnd()
        Dim errstr As String = errTask.Result
        myProcess.Close()
        Return errstr
    End Function
    Public Shared Function GetFatherDepartments_ByCode(ByVal childCode As String) As String
        ' Doubling single quotes keeps the code inside the SQL literal, so a'b is sent as 'a''b'.
        ' The three-part name calls the function in another database.
        Dim sql As String = "select [人事管理].dbo.[TELLEVAN_fn_GetFatherDepartments_ByCode]('" & Replace(childCode, "'", "''") & "')"
        ' When the configured catalog matches this name, ignoring case, the function is called in
        ' the current database instead; ToLower throws if DataBase is Nothing.
        If Data.DataBase.ToLower = "dbzhiban" Then
            sql = "select dbo.[TELLEVAN_fn_GetFatherDepartments_ByCode]('" & Replace(childCode, "'", "''") & "')"
        End If
        ' Assigning to the function name sets the return value, which is "" for a NULL result.
        GetFatherDepartments_ByCode = Data.GetOneResult(sql)
    End Function
End Class
