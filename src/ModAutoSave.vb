' Client helpers that check a built-in serial number against a remoting service on the database
' host, read the database server's clock, write rows to a log table, and connect or remove network
' shares through net use via Data.SendCMD. All database work goes through Data, so its connection
' settings must resolve first.
Imports System.Net
Imports System.Net.Dns
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Channels.Http
Module ModAutoSave
    Friend Const c_SN As String = "YOUR-SERIAL-NUMBER"
    ''' <summary>
    ''' No code in this module assigns it, so while it stays empty each _ValidUsbkey call repeats
    ''' the remote check.
    ''' </summary>
    Friend m_ServerSN As String = ""
    ''' <summary>
    ''' Log type that AddLog writes to 日志表.日志类型.
    ''' </summary>
    Public Enum AutoSaveLogRiskLevel
        高
    End Enum
    Public Function _ValidUsbkey() As Boolean
        '第一次验证序列号
        If m_ServerSN = "" Then
            Dim m_ServerSN1 As String = ""
            Dim objChannel As TcpClientChannel
            objChannel = New TcpClientChannel()
            Try
                ' The channel is unregistered after the call, so a later call can register a fresh
                ' one.
                ChannelServices.RegisterChannel(objChannel)
                Dim remoteHI As String = "tcp://" & Data.Server & ":8086/Hi"
                Dim dtest As RemoteHello.Hello = CType(Activator.GetObject _
                        (GetType(RemoteHello.Hello), remoteHI), RemoteHello.Hello)
                ' The check passes only if ValideSN returns exactly c_SN; any exception shows a
                ' message box and yields False.
                m_ServerSN1 = dtest.ValideSN(c_SN)
            Catch ex As Exception
                m_ServerSN1 = ""
                MsgBox("验证失败。" & ex.ToString())
            End Try
            Try
                ChannelServices.UnregisterChannel(objChannel)
            Catch
            End Try
            Return m_ServerSN1 = c_SN
        Else
            Return m_ServerSN = c_SN
        End If
    End Function
    '取系统时间
    Public Function systime() As Date
        Dim a As Date
        ' The time comes from the database server's getdate(), not the local clock. It passes
        ' through its string form, so fractional seconds are dropped.
        a = Convert.ToDateTime(Data.GetOneResult("select getdate()"))
        Return a
    End Function
    Public Sub AddLog(ByVal cDept As String, ByVal personcode As String, ByVal personname As String, ByVal iLogType As Integer, ByVal sLog As String, ByVal cTarget As String)
        Dim sql As String
        Try
            Dim str_host As String = GetHostName()
            Dim ipinfo As IPHostEntry = Resolve(str_host)
            ' The log records the first address that resolution returns for the local host name.
            Dim ip_ As String = ipinfo.AddressList(0).ToString
            ' Style 20 stores the date as yyyy-mm-dd hh:mi:ss text; the text values have their
            ' single quotes doubled.
            sql = "insert into 日志表(日期,部门,人员编号,人员,日志类型,日志,ip地址,操作对像) values(convert(varchar(19), getdate(), 20),'" _
                   & Replace(cDept, "'", "''") & "','" & Replace(personcode, "'", "''") & "','" & Replace(personname, "'", "''") & "'," & iLogType.ToString() & ",'" & sLog.Replace("'", "''") & "','" & ip_ & "','" & Replace(cTarget, "'", "''") & "')"
            Data.ExecuteNoneQuery(sql)
        Catch ex As Exception

        End Try
    End Sub
    Private Function QuoteArg(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        ' Embedded quotes are stripped so the value stays one argument: C:\a "b" becomes "C:\a b".
        Return """" & s.Replace("""", "") & """"
    End Function
#Region "关闭网络共享"
    Public Function DeleteNetUse(ByVal sDir As String) As Boolean
        Try
            If sDir.EndsWith("\") Then sDir = sDir.Substring(0, sDir.Length - 1)
            ' The error text is ignored, so False comes only from an exception, such as a Nothing
            ' path.
            Call Data.SendCMD("net use " & QuoteArg(sDir) & " /delete /yes ")
            ' \\srv\share\sub deletes \\srv\share\sub, then \\srv\share, then \\srv; at \\srv the
            ' last backslash is at index 1, so the recursion stops.
            If sDir.LastIndexOf("\") > 2 Then
                sDir = sDir.Substring(0, sDir.LastIndexOf("\"))
            Else
                sDir = ""
            End If
            If sDir <> "" Then Call DeleteNetUse(sDir)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "开启网络共享"
    Public Function AddNetUse(ByVal sDir As String, ByVal sUser As String, ByVal sPwd As String) As Boolean
        Dim ip As String = sDir
        If ip.StartsWith("\\") = True Then
            ip = ip.Substring(2)
        End If
        If ip.IndexOf("\") > 0 Then
            ' \\srv\share\dir becomes srv\share\dir, then srv, and then \\srv, so the connection
            ' is made to the host root.
            ip = ip.Substring(0, ip.IndexOf("\"))
        End If
        ip = "\\" & ip
        Dim sRtn As String = ""
        If sUser <> "" Then
            sRtn = Data.SendCMD("net use " & QuoteArg(ip) & " " & QuoteArg(sPwd) & " /user:" & QuoteArg(sUser))
        Else
            sRtn = Data.SendCMD("net use " & QuoteArg(ip))
        End If
        ' Any standard-error text from net use is thrown as the exception message.
        If sRtn <> "" Then Throw New Exception(sRtn)
        Return True
    End Function
#End Region
End Module
