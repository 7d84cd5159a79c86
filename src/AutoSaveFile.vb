' Archives the source files recorded for a 版号 (bh). Each listed file is copied into a local temp
' folder, the folder is packed into one bh.rar with the Winrar helper, and the archive is copied
' into a dated folder under the configured archive path. The copy is checked by size, and the
' result is then written back to PRDIFQ and PRDIFO in one batch of statements. SetNeedSave flags a
' bh in PRDIFO.IFO24. SaveFile_Auto later picks flagged, not-yet-attempted bh values and runs
' _Save on each. SaveFile_Manual runs the same pipeline on a caller-supplied file list and reports
' through message boxes instead of log entries.
Imports JALRINIX.Uni
Imports System.IO
Imports System.Windows.Forms
Public Class AutoSaveFile

    ''' <summary>
    ''' Connection settings are assigned on Data rather than on this instance, so they stay in
    ''' effect for any later code that uses Data.
    ''' </summary>
    Public Sub New(ByVal db_ip As String, ByVal db_catalog As String, ByVal db_username As String, ByVal db_password As String, ByVal db_timeout As Integer)
        Data.Server = db_ip
        Data.DataBase = db_catalog
        Data.UserName = db_username
        Data.Password = db_password
        Data.Timeout = db_timeout
    End Sub
    ''' <summary>
    ''' Same as the first constructor, and also stores p_SN in ModAutoSave.m_ServerSN, which is
    ''' module-level state that outlives this instance.
    ''' </summary>
    Public Sub New(ByVal db_ip As String, ByVal db_catalog As String, ByVal db_username As String, ByVal db_password As String, ByVal db_timeout As Integer, ByVal p_SN As String)
        Data.Server = db_ip
        Data.DataBase = db_catalog
        Data.UserName = db_username
        Data.Password = db_password
        Data.Timeout = db_timeout
        ModAutoSave.m_ServerSN = p_SN
    End Sub
    ''' <summary>
    ''' Queries the parameter row '是否使用自动存档' on every access, so a change in 参数表 takes effect at
    ''' once. Only a result equal to "yes" enables archiving; any other text, including an empty
    ''' result, disables it.
    ''' </summary>
    Private ReadOnly Property _IsUse As Boolean
        Get
            Return Data.GetOneResult("select 参数 from 参数表 where 参数名称='是否使用自动存档'") = "yes"
        End Get
    End Property
    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal by doubling each apostrophe, e.g. a'b
    ''' becomes a''b. Nothing becomes an empty string, so a missing value is written as ''. The
    ''' string values spliced into SQL below are wrapped in this.
    ''' </summary>
    Private Shared Function SqlStr(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' 设置是否需要自动存档的状态
    ''' </summary>
    ''' <param name="bh">版号</param>
    ''' <param name="personcode">操作人编号，如果操作人是系统自动处理，那么传入一个‘0’</param>
    ''' <param name="personname">操作人名称，如果操作人是系统自动处理，那么传入操作人为系统自动</param>
    Public Function SetNeedSave(ByVal bh As String, ByVal personcode As String, ByVal personname As String) As Boolean
        ' With archiving switched off, PRDIFO is left untouched and the call still reports
        ' success.
        If Not _IsUse Then
            Return True
        End If
        Dim mkmc As String = "包装"
        ' Counts pending files for bh. IFQ08=0 marks rows not yet archived, because archived rows
        ' are inserted with IFQ08=1 by the save methods. Rows with an empty folder (IFQ03) or file
        ' name (IFQ04) are ignored, matching the filter _Save uses to build its file list.
        Dim sql As String = "select count(1) as [FileCount] from PRDIFQ where IFQ02='" + SqlStr(bh) + "' and  IFQ08=0 and IFQ03<>'' and IFQ04<>''"
        sql = Data.GetOneResult(sql)
        ' An empty query result is treated as a count of zero.
        If sql = "" Then
            sql = "0"
        End If
        ' The count string is converted implicitly, e.g. "3" becomes 3, which selects IFO24=1.
        Dim skcount As Integer = sql
        ' IFO24 becomes 1 when at least one pending file exists and 0 otherwise. SaveFile_Auto
        ' only picks rows with IFO24=1, so a count of 0 takes this bh out of the automatic queue.
        If skcount > 0 Then
            sql = "update PRDIFO set IFO24=1 where IFO02='" + SqlStr(bh) + "'"
        Else
            sql = "update PRDIFO set IFO24=0 where IFO02='" + SqlStr(bh) + "'"
        End If
        Try
            ' A False result and an exception are logged separately at high risk level, and either
            ' one makes the method return False.
            If Not Data.ExecuteNoneQuery(sql) Then
                ModAutoSave.AddLog(mkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档。失败。在成功更新是否需要存档时。", bh)
                Return False
            End If
        Catch ex As Exception
            ModAutoSave.AddLog(mkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档。失败。在更新是否需要存档时出现错误。" + ex.Message, bh)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' 手动存档
    ''' </summary>
    ''' <param name="dt">待存档的源文件数据(IFQ02,IFQ03,IFQ04,IFQ07)</param>
    ''' <param name="personcode">操作人编号</param>
    Public Function SaveFile_Manual(ByVal bh As String, ByVal dt As DataTable, ByVal personcode As String, ByVal personname As String) As Boolean
        ' Unlike SetNeedSave, a disabled system counts as a failed manual archive.
        If Not _IsUse Then
            MsgBox("存档失败，系统设置为不使用自动存档。")
            Return False
        End If
        Dim czmkmc As String = "手动存档"
        ' Start time, used only for the duration text in the success log entry.
        Dim dtStartDateTime As DateTime = Date.Now
        Dim SqlList As New ArrayList
        ' The archive is named after the bh, e.g. bh A123 gives A123.rar, and it is created
        ' directly under tempPath.
        Dim filezip_name As String = bh + ".rar"
        ' This temp root is shared with SaveFile_Auto, which deletes it entirely before each
        ' automatic run.
        Dim tempPath As String = Application.StartupPath + "\Temp\AutoSaveFile"
        ' The key check must pass before any file or database work starts.
        If Not _ValidUsbkey() Then
            MsgBox("不能使用未经授权的程序，请检查服务器加密狗或者与软件公司联系。")
            Return False
        End If
        ' A null or empty file list counts as success; nothing is archived and PRDIFO is not
        ' changed.
        If dt Is Nothing Then
            Return True
        End If
        If dt.Rows.Count = 0 Then
            Return True
        End If
        Dim sql As String
        ' Each path parameter is stored as path|user|password, so the value must contain at least
        ' two '|' separators or the index reads below throw.
        sql = "select 参数 from 参数表 where 参数名称='存档默认路径'"
        sql = Data.GetOneResult(sql)
        If sql = "" Then
            MsgBox("存档失败，没有设置存档路径。")
            Return False
        End If
        Dim cdPath As String()
        cdPath = sql.Split("|")
        Dim cdPath_Path As String = cdPath(0)
        Dim cdPath_User As String = cdPath(1)
        Dim cdPath_Pwd As String = cdPath(2)
        ' This empty check keeps the later Substring(Length - 1) call in range.
        If cdPath_Path = "" Then
            MsgBox("存档失败，设置的存档路径格式不正确。")
            Return False
        End If
        ' For a UNC path, any existing network connection is dropped first and then reopened with
        ' the configured user and password, so the configured login is the one in effect. Local
        ' paths skip this step.
        If cdPath_Path.StartsWith("\\") Then
            Try
                If Not DeleteNetUse(cdPath_Path) Then
                    MsgBox("存档失败，存档路径访问失败,在清除原登录信息时。")
                    Return False
                End If
                If Not AddNetUse(cdPath_Path, cdPath_User, cdPath_Pwd) Then
                    MsgBox("存档失败，存档路径访问失败,在设置新的登录信息时。")
                    Return False
                End If
            Catch ex As Exception
                MsgBox("存档失败，在访问存档路径时出现错误。" + ex.Message)
                Return False
            End Try
        End If
        ' The production (制作部) path uses the same format and connect step as the archive path; any
        ' failure aborts the archive.
        sql = "select 参数 from 参数表 where 参数名称='制作部默认路径'"
        sql = Data.GetOneResult(sql)
        If sql = "" Then
            MsgBox("存档失败，没有设置制作部路径。")
            Return False
        End If
        Dim zzbPath As String()
        zzbPath = sql.Split("|")
        Dim zzbPath_Path As String = zzbPath(0)
        Dim zzbPath_User As String = zzbPath(1)
        Dim zzbPath_Pwd As String = zzbPath(2)
        If zzbPath_Path.StartsWith("\\") Then
            Try
                If Not DeleteNetUse(zzbPath_Path) Then
                    MsgBox("存档失败，制作部路径访问失败,在清除原登录信息时。")
                    Return False
                End If
                If Not AddNetUse(zzbPath_Path, zzbPath_User, zzbPath_Pwd) Then
                    MsgBox("存档失败，制作部路径访问失败,在设置新的登录信息时。")
                    Return False
                End If
            Catch ex As Exception
                MsgBox("存档失败，在制作部路径时出现错误。" + ex.Message)
                Return False
            End Try
        End If
        ' The imposition (拼版) path is read and connected the same way.
        sql = "select 参数 from 参数表 where 参数名称='拼版默认路径'"
        sql = Data.GetOneResult(sql)
        If sql = "" Then
            MsgBox("存档失败，没有设置拼版路径。")
            Return False
        End If
        Dim pbPath As String()
        pbPath = sql.Split("|")
        Dim pbPath_Path As String = pbPath(0)
        Dim pbPath_User As String = pbPath(1)
        Dim pbPath_Pwd As String = pbPath(2)
        If pbPath_Path.StartsWith("\\") Then
            Try
                If Not DeleteNetUse(pbPath_Path) Then
                    MsgBox("存档失败，拼版路径访问失败,在清除原登录信息时。")
                    Return False
                End If
                If Not AddNetUse(pbPath_Path, pbPath_User, pbPath_Pwd) Then
                    MsgBox("存档失败，拼版路径访问失败,在设置新的登录信息时。")
                    Return False
                End If
            Catch ex As Exception
                MsgBox("存档失败，在访问拼版路径时出现错误。" + ex.Message)
                Return False
            End Try
        End If

        ' Adds a trailing separator if needed, then appends a date folder from systime() in
        ' yy.MM.dd form, e.g. \\host\share becomes \\host\share\yy.MM.dd.
        If cdPath_Path.Substring(cdPath_Path.Length - 1) <> System.IO.Path.DirectorySeparatorChar Then
            cdPath_Path += System.IO.Path.DirectorySeparatorChar
        End If
        cdPath_Path += systime().ToString("yy.MM.dd")

        Dim khmc As String = ""
        Dim pm As String = ""
        Try
            ' The product master row for this bh must exist; if it is missing, archiving stops
            ' before any file is copied.
            Dim temp_oDataTable1 As DataTable = Data.GetDataTable("select [客户名称],[品名] from [生产_产品资料主表] where [版号]='" + SqlStr(bh) + "'")
            If temp_oDataTable1 Is Nothing OrElse temp_oDataTable1.Rows.Count = 0 Then
                MsgBox("存档失败，未能获取该版号的客户和品名。")
                Return False
            End If
            ' Item returns Object, and the implicit conversion to String throws on DBNull; that
            ' exception is caught below.
            khmc = temp_oDataTable1.Rows(0).Item("客户名称")
            pm = temp_oDataTable1.Rows(0).Item("品名")
        Catch ex As Exception
            MsgBox("存档失败，在获取该版号的客户和品名时出现错误。" + ex.Message)
            Return False
        End Try
        Dim gongxubh As String
        Dim tempFilePath As String, sourceFilePath As String, sourceFileName As String, tempFilePath_Folder As String, newFileFolderNamePath As String, czzname As String
        Dim oSubDir As String()
        Dim subDirCount As Integer
        Dim i As Integer
        Dim ltb As Integer = dt.Rows.Count - 1
        Try
            For i = 0 To ltb
                ' For each row, IFQ03 is the source folder, IFQ04 is the file name relative to
                ' that folder (it may include subfolders), and IFQ07 is the operator name.
                newFileFolderNamePath = dt.Rows(i).Item("IFQ03")
                sourceFileName = dt.Rows(i).Item("IFQ04")
                czzname = dt.Rows(i).Item("IFQ07")
                ' The last segment of the folder becomes the process folder, e.g. D:\work\A123\G05
                ' gives G05. A folder ending in '\' gives an empty segment, so its files land
                ' directly under the bh temp folder.
                oSubDir = newFileFolderNamePath.Split("\")
                subDirCount = oSubDir.Length
                gongxubh = oSubDir(subDirCount - 1)
                ' One missing folder or file aborts the whole archive before compression. Files
                ' already copied stay in the temp folder.
                If Directory.Exists(newFileFolderNamePath) = False Then
                    MsgBox("存档失败，未找到源文件路径：" + newFileFolderNamePath)
                    Return False
                End If
                If Not System.IO.File.Exists(newFileFolderNamePath + "\" + sourceFileName) Then
                    MsgBox("存档失败，未找到源文件路径：" + newFileFolderNamePath + "\" + sourceFileName)
                    Return False
                End If
                ' The temp layout is tempPath\bh\process\file. For a file name such as sub\x.ai,
                ' the trim to the last backslash creates tempPath\bh\G05\sub before the copy.
                tempFilePath = tempPath + "\" + bh + "\" + gongxubh
                tempFilePath_Folder = tempFilePath + "\" + sourceFileName
                tempFilePath_Folder = tempFilePath_Folder.Substring(0, tempFilePath_Folder.LastIndexOf("\"))
                If Directory.Exists(tempFilePath_Folder) = False Then
                    Directory.CreateDirectory(tempFilePath_Folder)
                End If
                ' Overwrite is enabled, so two rows with the same name under the same process
                ' folder leave only the later copy.
                System.IO.File.Copy(newFileFolderNamePath + "\" + sourceFileName, tempFilePath + "\" + sourceFileName, True)
                sourceFilePath = cdPath_Path + "\" + bh + "\" + gongxubh
                ' The insert records the file as archived (IFQ08=1) at its final archive location.
                ' It is only queued here and runs after the upload has been checked.
                sql = "insert into PRDIFQ(IFQ02,IFQ03,IFQ04,IFQ05,IFQ06,IFQ07,IFQ08) values('" + SqlStr(bh) + "','" + SqlStr(sourceFilePath) + "','" + SqlStr(sourceFileName) + "','手动存档','" + SqlStr(personcode) + "','" + SqlStr(personname) + "',1)"
                SqlList.Add(sql)
            Next
        Catch ex As Exception
            MsgBox("存档失败，在将源文件复制到临时目录时。" + ex.Message)
            Return False
        End Try
        Try
            If Not Winrar.Exists() Then
                MsgBox("存档失败，主机可能没有安装Winrar，未能压缩文件。")
                Return False
            End If
            ' Compresses the bh temp folder into filezip_name, then deletes that folder
            ' recursively so only the .rar remains under tempPath.
            Winrar.CompressRAR(bh, tempPath, filezip_name, "")
            System.IO.Directory.Delete(tempPath + "\" + bh, True)
        Catch ex As Exception
            MsgBox("存档失败，压缩文件时出现错误。" + ex.Message)
            Return False
        End Try

        Try
            ' Creates the date folder on the archive path on first use that day.
            If Not Directory.Exists(cdPath_Path) Then
                Directory.CreateDirectory(cdPath_Path)
            End If
        Catch ex As Exception
            MsgBox("存档失败，在存档服务器上创建日期文件夹时出现错误。" + ex.Message)
            Return False
        End Try
        Try
            ' Overwrite is enabled, so archiving the same bh again on the same day replaces the
            ' earlier archive.
            System.IO.File.Copy(tempPath + "\" + filezip_name, cdPath_Path + "\" + filezip_name, True)
        Catch ex As Exception
            MsgBox("存档失败，在上传时出现错误。" + ex.Message)
            Return False
        End Try
        Dim filesize As Long = 0
        Try
            ' The check is existence plus equal byte length of the uploaded and local archives;
            ' content is not compared. The uploaded length is kept for the log.
            Dim oTargetFileInfo = New FileInfo(cdPath_Path + "\" + filezip_name)
            If Not oTargetFileInfo.Exists Then
                MsgBox("存档失败，上传文件后文件不存在。")
                Return False
            End If
            filesize = oTargetFileInfo.Length
            Dim oLocalFileInfo = New FileInfo(tempPath + "\" + filezip_name)
            If oTargetFileInfo.Length <> oLocalFileInfo.Length Then
                MsgBox("存档失败，上传的文件无效。")
                Return False
            End If
        Catch ex As Exception
            MsgBox("存档失败，在验证存档文件时出现错误。" + ex.Message)
            Return False
        End Try
        ' Batch order: the queued archived-row inserts run first, then every non-archived row for
        ' bh is deleted, then the PRDIFO row is marked archived (IFO22=1, time IFO23) and flagged
        ' (IFO24=1). The delete's IFQ08<>1 filter keeps the rows just inserted.
        SqlList.Add("delete from PRDIFQ where IFQ02='" + SqlStr(bh) + "' and IFQ08<>1")
        SqlList.Add("update PRDIFO set IFO22=1,IFO23=getdate(),IFO24=1 where IFO02='" + SqlStr(bh) + "'")
        Try
            If Not Data.ExecuteNoneQueryMulti(SqlList) Then
                MsgBox("存档失败，更新存档状态失败。")
                Return False
            End If
        Catch ex As Exception
            MsgBox("存档失败，在更新存档状态时出现错误。" + ex.Message)
            Return False
        End Try
        ' Picks the largest unit that fits and divides, e.g. 5242880 bytes is at least 1024*1024
        ' and becomes 5MB. The TB bound uses 1024.0 because 1024^4 would overflow Integer, while
        ' 1024^3 = 1073741824 still fits.
        Dim iSize As Double = filesize
        Dim sDanwei As String = "B"
        If iSize >= (1024.0 * 1024 * 1024 * 1024) Then
            iSize = iSize / (1024.0 * 1024 * 1024 * 1024)
            sDanwei = "TB"
        ElseIf iSize >= (1024 * 1024 * 1024) Then
            iSize = iSize / (1024 * 1024 * 1024)
            sDanwei = "GB"
        ElseIf iSize >= (1024 * 1024) Then
            iSize = iSize / (1024 * 1024)
            sDanwei = "MB"
        ElseIf iSize >= (1024) Then
            iSize = iSize / (1024)
            sDanwei = "KB"
        End If

        Dim dtEndDateTime As DateTime = Date.Now
        ' Whole elapsed seconds are split into hours, minutes and seconds by repeated subtraction,
        ' e.g. 3725 gives h=1 with 125 left, then m=2 with 5 left, so s=5.
        Dim iCha As Double = DateDiff(DateInterval.Second, dtStartDateTime, dtEndDateTime)
        Dim h As Integer = 0, m As Integer = 0, s As Integer = 0
        Do Until iCha < (60 * 60)
            h = h + 1
            iCha = iCha - (60 * 60)
        Loop
        Do Until iCha < 60
            m = m + 1
            iCha = iCha - 60
        Loop
        s = Convert.ToInt16(iCha)
        ' Hours and minutes are prepended only when nonzero, so a 40-second run reads 40秒。 and the
        ' 3725-second run reads 1小时2分钟5秒。.
        Dim Stime As String = "" & s & "秒。"
        If m > 0 Then
            Stime = "" & m & "分钟" & Stime
        End If
        If h > 0 Then
            Stime = "" & h & "小时" & Stime
        End If

        ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" & bh & ",手动存档成功。档案大小：" & Math.Round(iSize, 2) & sDanwei & "，用时：" & Stime, bh)

        Try
            ' The archive is already uploaded and recorded, so a failure to delete the local copy
            ' is ignored.
            System.IO.File.Delete(tempPath + "\" + filezip_name)
        Catch ex As Exception
        End Try

        Dim tem_path As String
        Dim tem_lastIndex As Integer
        Try
            ' Source cleanup: for each row, the parent of IFQ03 is deleted recursively, then its
            ' own parent is deleted if it has no subfolders. For example, D:\work\A123\G05 removes
            ' D:\work\A123 and then D:\work if empty of folders. Any error ends the loop silently.
            For i = 0 To ltb
                tem_path = dt.Rows(i).Item("IFQ03")
                If tem_path <> "" Then
                    tem_lastIndex = tem_path.LastIndexOf("\")
                    ' A path whose only backslash is at position 0, or that has none, is skipped.
                    If tem_lastIndex > 0 Then
                        tem_path = tem_path.Substring(0, tem_lastIndex)
                        If Directory.Exists(tem_path) Then
                            Directory.Delete(tem_path, True)
                        End If
                        tem_lastIndex = tem_path.LastIndexOf("\")
                        tem_path = tem_path.Substring(0, tem_lastIndex)
                        If Directory.Exists(tem_path) Then
                            ' The delete is non-recursive, so a folder that still holds files
                            ' throws, and that lands in the silent catch.
                            If Directory.GetDirectories(tem_path).Length = 0 Then
                                Directory.Delete(tem_path)
                            End If
                        End If
                    End If
                End If

            Next
        Catch ex As Exception
        End Try
        ' Only the archive path's network connection is dropped at the end; the other two stay
        ' connected.
        If cdPath_Path.StartsWith("\\") Then
            Try
                ModAutoSave.DeleteNetUse(cdPath_Path)
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function
    Public Sub SaveFile_Auto()
        ' Clears the whole temp root first, ignoring errors such as a missing folder, so files
        ' left by an interrupted run are not packed into the next archive.
        If Not _IsUse Then
            Return
        End If
        Dim czmkmc As String = "自动存档", personcode As String = "0", personname As String = "自动存档"
        Dim tempPath As String = Application.StartupPath + "\Temp\AutoSaveFile"
        Try
            Directory.Delete(tempPath, True)
        Catch ex As Exception
        End Try

        ' Selects bh values with IFO10 in the last 30 days, IFO24=1 and IFO22 still null, oldest
        ' first. _Save sets IFO22 on success (1) and on most failures (0), so those bh values are
        ' not picked again.
        Dim sql As String = "begin declare @beginday datetime set @beginday=dateadd(day,-30, getdate()) select [IFO02] from [PRDIFO] where [IFO10]>=@beginday and [IFO24]=1 and [IFO22] is null order by [IFO10] end"
        Dim temp_oDataTable As DataTable = Nothing
        Try
            temp_oDataTable = Data.GetDataTable(sql)
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "自动存档获取需要存档的版号时出现错误。" + ex.Message, "自动存档")
            Exit Sub
        End Try
        If temp_oDataTable Is Nothing OrElse temp_oDataTable.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim i As Integer = 0
        Dim ltb As Integer = temp_oDataTable.Rows.Count - 1
        ' Each bh is handled on its own: an exception is logged and the loop moves on. _Save's
        ' Boolean result is ignored because it logs its own failures.
        For i = 0 To ltb
            Try
                _Save(temp_oDataTable.Rows(i).Item("IFO02"))
            Catch ex As Exception
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" & temp_oDataTable.Rows(i).Item("IFO02") & ",自动存档时出现错误。" & ex.Message, temp_oDataTable.Rows(i).Item("IFO02"))
            End Try

        Next
    End Sub
    ''' <summary>
    ''' Automatic counterpart of SaveFile_Manual for one bh. It takes its file list from pending
    ''' PRDIFQ rows and reports through the log. Most failures also write IFO22=0 through
    ''' _SaveResult.
    ''' </summary>
    Private Function _Save(ByVal bh As String) As Boolean
        Dim czmkmc As String = "自动存档", personcode As String = "0", personname As String = "自动存档"
        Dim dtStartDateTime As DateTime = Date.Now
        Dim SqlList As New ArrayList
        Dim filezip_name As String = bh + ".rar"
        Dim tempPath As String = Application.StartupPath + "\Temp\AutoSaveFile"
        ' This failure writes no result, so IFO22 stays null and the bh is tried again on the next
        ' run.
        If Not ModAutoSave._ValidUsbkey() Then
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，程序未经授权。", bh)
            Return False
        End If
        Dim sql As String
        ' DISTINCT over folder, file, operator code and name merges duplicate pending rows. The
        ' filter matches SetNeedSave's count.
        sql = "select DISTINCT IFQ03, IFQ04, IFQ06, IFQ07 from PRDIFQ where IFQ02='" + SqlStr(bh) + "' and  IFQ08=0 and IFQ03<>'' and IFQ04<>''"
        Dim temp_oDataTable As DataTable = Nothing
        Try
            temp_oDataTable = Data.GetDataTable(sql)
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在获取需要存档的文件列表时出现错误。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try
        ' Unlike the manual path, an empty file list is a failure and is marked with IFO22=0.
        If temp_oDataTable Is Nothing OrElse temp_oDataTable.Rows.Count = 0 Then
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。获取到的需要存档的文件列表为空。", bh)
            _SaveResult(bh, 0)
            Return False
        End If
        sql = "select 参数 from 参数表 where 参数名称='存档默认路径'"
        sql = Data.GetOneResult(sql)
        If sql = "" Then
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，没有设置存档路径。", bh)
            _SaveResult(bh, 0)
            Return False
        End If
        Dim cdPath As String()
        cdPath = sql.Split("|")
        Dim cdPath_Path As String = cdPath(0)
        Dim cdPath_User As String = cdPath(1)
        Dim cdPath_Pwd As String = cdPath(2)
        If cdPath_Path = "" Then
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，设置的存档路径格式不正确。", bh)
            _SaveResult(bh, 0)
            Return False
        End If
        If cdPath_Path.StartsWith("\\") Then
            Try
                If Not DeleteNetUse(cdPath_Path) Then
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，存档路径访问失败,在清除原登录信息时。", bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
                If Not AddNetUse(cdPath_Path, cdPath_User, cdPath_Pwd) Then
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，存档路径访问失败,在设置新的登录信息时。", bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
            Catch ex As Exception
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在访问存档路径时出现错误。" + ex.Message, bh)
                _SaveResult(bh, 0)
                Return False
            End Try
        End If
        sql = "select 参数 from 参数表 where 参数名称='制作部默认路径'"
        sql = Data.GetOneResult(sql)
        If sql = "" Then
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，没有设置制作部路径。", bh)
            _SaveResult(bh, 0)
            Return False
        End If
        Dim zzbPath As String()
        zzbPath = sql.Split("|")
        Dim zzbPath_Path As String = zzbPath(0)
        Dim zzbPath_User As String = zzbPath(1)
        Dim zzbPath_Pwd As String = zzbPath(2)
        If zzbPath_Path.StartsWith("\\") Then
            Try
                If Not DeleteNetUse(zzbPath_Path) Then
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，制作部路径访问失败,在清除原登录信息时。", bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
                If Not AddNetUse(zzbPath_Path, zzbPath_User, zzbPath_Pwd) Then
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，制作部路径访问失败,在设置新的登录信息时。", bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
            Catch ex As Exception
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在访问制作部路径时出现错误。" + ex.Message, bh)
                _SaveResult(bh, 0)
                Return False
            End Try
        End If
        sql = "select 参数 from 参数表 where 参数名称='拼版默认路径'"
        sql = Data.GetOneResult(sql)
        If sql = "" Then
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，没有设置拼版路径。", bh)
            _SaveResult(bh, 0)
            Return False
        End If
        Dim pbPath As String()
        pbPath = sql.Split("|")
        Dim pbPath_Path As String = pbPath(0)
        Dim pbPath_User As String = pbPath(1)
        Dim pbPath_Pwd As String = pbPath(2)
        If pbPath_Path.StartsWith("\\") Then
            Try
                If Not DeleteNetUse(pbPath_Path) Then
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，拼版路径访问失败,在清除原登录信息时。", bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
                If Not AddNetUse(pbPath_Path, pbPath_User, pbPath_Pwd) Then
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败，拼版路径访问失败,在设置新的登录信息时。", bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
            Catch ex As Exception
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在访问拼版路径时出现错误。" + ex.Message, bh)
                _SaveResult(bh, 0)
                Return False
            End Try
        End If

        If cdPath_Path.Substring(cdPath_Path.Length - 1) <> System.IO.Path.DirectorySeparatorChar Then
            cdPath_Path += System.IO.Path.DirectorySeparatorChar
        End If
        cdPath_Path += systime().ToString("yy.MM.dd")

        Dim khmc As String = ""
        Dim pm As String = ""
        Try
            Dim temp_oDataTable1 As DataTable = Data.GetDataTable("select [客户名称],[品名] from [生产_产品资料主表] where [版号]='" + SqlStr(bh) + "'")
            ' A missing product row returns without _SaveResult, leaving IFO22 null so the next
            ' run retries it. An exception in the lookup is marked as failed.
            If temp_oDataTable1 Is Nothing OrElse temp_oDataTable1.Rows.Count = 0 Then
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。未能获取该版号的客户和品名。", bh)
                Return False
            End If
            khmc = temp_oDataTable1.Rows(0).Item("客户名称")
            pm = temp_oDataTable1.Rows(0).Item("品名")
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在获取该版号的客户和品名时出现错误。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try
        Dim gongxubh As String
        Dim tempFilePath As String, sourceFilePath As String, sourceFileName As String, tempFilePath_Folder As String, newFileFolderNamePath As String, czz As String, czzname As String
        Dim oSubDir As String()
        Dim subDirCount As Integer
        Dim i As Integer
        Dim ltb As Integer = temp_oDataTable.Rows.Count - 1
        Try
            For i = 0 To ltb
                newFileFolderNamePath = temp_oDataTable.Rows(i).Item("IFQ03")
                sourceFileName = temp_oDataTable.Rows(i).Item("IFQ04")
                ' IFQ06 and IFQ07 hold the operator code and name that jitiao records as the
                ' responsible person when a source is missing.
                czz = temp_oDataTable.Rows(i).Item("IFQ06")
                czzname = temp_oDataTable.Rows(i).Item("IFQ07")
                oSubDir = newFileFolderNamePath.Split("\")
                subDirCount = oSubDir.Length
                gongxubh = oSubDir(subDirCount - 1)
                If Directory.Exists(newFileFolderNamePath) = False Then
                    ' A missing source folder or file first records a rework entry against this
                    ' process through jitiao, then logs and marks the bh failed.
                    jitiao(gongxubh, bh, khmc, pm, czz, czzname, "自动存档时未找到源文件路径：" + newFileFolderNamePath, personcode, personname)
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。未找到源文件路径：" + newFileFolderNamePath, bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
                If Not System.IO.File.Exists(newFileFolderNamePath + "\" + sourceFileName) Then
                    jitiao(gongxubh, bh, khmc, pm, czz, czzname, "自动存档时未找到源文件：" + newFileFolderNamePath + "\" + sourceFileName, personcode, personname)
                    ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。未找到源文件：" + newFileFolderNamePath + "\" + sourceFileName, bh)
                    _SaveResult(bh, 0)
                    Return False
                End If
                tempFilePath = tempPath + "\" + bh + "\" + gongxubh
                tempFilePath_Folder = tempFilePath + "\" + sourceFileName
                tempFilePath_Folder = tempFilePath_Folder.Substring(0, tempFilePath_Folder.LastIndexOf("\"))
                If Directory.Exists(tempFilePath_Folder) = False Then
                    Directory.CreateDirectory(tempFilePath_Folder)
                End If
                System.IO.File.Copy(newFileFolderNamePath + "\" + sourceFileName, tempFilePath + "\" + sourceFileName, True)
                sourceFilePath = cdPath_Path + "\" + bh + "\" + gongxubh
                ' Archived rows are written with operator code 0 and operator name 自动存档 taken from
                ' the locals set at the top.
                sql = "insert into PRDIFQ(IFQ02,IFQ03,IFQ04,IFQ05,IFQ06,IFQ07,IFQ08) values('" + SqlStr(bh) + "','" + SqlStr(sourceFilePath) + "','" + SqlStr(sourceFileName) + "','0171','" + SqlStr(personcode) + "','" + SqlStr(personname) + "',1)"
                SqlList.Add(sql)
            Next
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在将源文件复制到临时目录时。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try
        Try
            If Not Winrar.Exists() Then
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。主机可能没有安装Winrar，未能压缩文件。", bh)
                _SaveResult(bh, 0)
                Return False
            End If
            Winrar.CompressRAR(bh, tempPath, filezip_name, "", True)
            ' Removing the bh temp folder right after compression leaves only the .rar for the
            ' upload step.
            System.IO.Directory.Delete(tempPath + "\" + bh, True)
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。压缩文件时出现错误。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try

        Try
            If Not Directory.Exists(cdPath_Path) Then
                Directory.CreateDirectory(cdPath_Path)
            End If
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在存档服务器上创建日期文件夹时出现错误。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try
        Try
            System.IO.File.Copy(tempPath + "\" + filezip_name, cdPath_Path + "\" + filezip_name, True)
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在上传时出现错误。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try
        Dim filesize As Long = 0
        Try
            Dim oTargetFileInfo = New FileInfo(cdPath_Path + "\" + filezip_name)
            If Not oTargetFileInfo.Exists Then
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。上传文件后文件不存在。", bh)
                _SaveResult(bh, 0)
                Return False
            End If
            filesize = oTargetFileInfo.Length
            Dim oLocalFileInfo = New FileInfo(tempPath + "\" + filezip_name)
            If oTargetFileInfo.Length <> oLocalFileInfo.Length Then
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。上传的文件无效。", bh)
                _SaveResult(bh, 0)
                Return False
            End If
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在验证存档文件时出现错误。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try
        SqlList.Add("delete from PRDIFQ where IFQ02='" + SqlStr(bh) + "' and IFQ08<>1")
        ' Unlike the manual path, IFO24 is left unchanged. Setting IFO22=1 is enough to drop the
        ' bh from the automatic query.
        SqlList.Add("update PRDIFO set IFO22=1,IFO23=getdate() where IFO02='" + SqlStr(bh) + "'")
        Try
            If Not Data.ExecuteNoneQueryMulti(SqlList) Then
                ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。更新存档状态失败。", bh)
                _SaveResult(bh, 0)
                Return False
            End If
        Catch ex As Exception
            ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档失败。在更新存档状态时出现错误。" + ex.Message, bh)
            _SaveResult(bh, 0)
            Return False
        End Try
        Dim iSize As Double = filesize
        Dim sDanwei As String = "B"
        If iSize >= (1024.0 * 1024 * 1024 * 1024) Then
            iSize = iSize / (1024.0 * 1024 * 1024 * 1024)
            sDanwei = "TB"
        ElseIf iSize >= (1024 * 1024 * 1024) Then
            iSize = iSize / (1024 * 1024 * 1024)
            sDanwei = "GB"
        ElseIf iSize >= (1024 * 1024) Then
            iSize = iSize / (1024 * 1024)
            sDanwei = "MB"
        ElseIf iSize >= (1024) Then
            iSize = iSize / (1024)
            sDanwei = "KB"
        End If

        ' The duration and size text follow the same rules as in SaveFile_Manual.
        Dim dtEndDateTime As DateTime = Date.Now
        Dim iCha As Double = DateDiff(DateInterval.Second, dtStartDateTime, dtEndDateTime)
        Dim h As Integer = 0, m As Integer = 0, s As Integer = 0
        Do Until iCha < (60 * 60)
            h = h + 1
            iCha = iCha - (60 * 60)
        Loop
        Do Until iCha < 60
            m = m + 1
            iCha = iCha - 60
        Loop
        s = Convert.ToInt16(iCha)
        Dim Stime As String = "" & s & "秒。"
        If m > 0 Then
            Stime = "" & m & "分钟" & Stime
        End If
        If h > 0 Then
            Stime = "" & h & "小时" & Stime
        End If

        ModAutoSave.AddLog(czmkmc, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" & bh & ",自动存档成功。档案大小：" & Math.Round(iSize, 2) & sDanwei & "，用时：" & Stime, bh)

        Try
            System.IO.File.Delete(tempPath + "\" + filezip_name)
        Catch ex As Exception
        End Try

        Dim tem_path As String
        Dim tem_lastIndex As Integer
        Try
            ' Same source-folder cleanup as the manual path; errors end it silently.
            For i = 0 To ltb
                tem_path = temp_oDataTable.Rows(i).Item("IFQ03")
                If tem_path <> "" Then
                    tem_lastIndex = tem_path.LastIndexOf("\")
                    If tem_lastIndex > 0 Then
                        tem_path = tem_path.Substring(0, tem_lastIndex)
                        If Directory.Exists(tem_path) Then
                            Directory.Delete(tem_path, True)
                        End If
                        tem_lastIndex = tem_path.LastIndexOf("\")
                        tem_path = tem_path.Substring(0, tem_lastIndex)
                        If Directory.Exists(tem_path) Then
                            If Directory.GetDirectories(tem_path).Length = 0 Then
                                Directory.Delete(tem_path)
                            End If
                        End If
                    End If
                End If

            Next
        Catch ex As Exception
        End Try

        If cdPath_Path.StartsWith("\\") Then
            Try
                ModAutoSave.DeleteNetUse(cdPath_Path)
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes iResult into IFO22 with the current time in IFO23. Every call in this class passes 0
    ''' to mark a failure; success is written by _Save's own batch. A database exception is logged
    ''' and returns False.
    ''' </summary>
    Private Function _SaveResult(ByVal bh As String, ByVal iResult As Integer) As Boolean
        Try
            Return Data.ExecuteNoneQuery("update [PRDIFO] set [IFO22]=" & iResult & ",[IFO23]=getdate() where [IFO02]='" & SqlStr(bh) & "'")
        Catch ex As Exception
            ModAutoSave.AddLog("自动存档", "0", "自动存档", ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档。失败。在保存存档结果时出现错误。" + ex.Message, bh)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a rework record into 质管 that names the process gongxu, the product and the operator.
    ''' Any error, including a department string without a comma, is only logged and never stops
    ''' _Save.
    ''' </summary>
    Private Sub jitiao(ByVal gongxu As String, ByVal bh As String, ByVal kh As String, ByVal pming As String, ByVal czz As String, ByVal czzname As String, ByVal fgyy As String, ByVal personcode As String, ByVal personname As String)
        Try
            Dim sql As String = ""
            ' The department value is split on commas and the second field (index 1) is used as
            ' the department code.
            Dim pBm As String = Data.GetFatherDepartments_ByCode(gongxu)
            Dim PPaths As String() = pBm.Split(",")
            pBm = PPaths(1)
            Dim bmmc As String = "", gxmc As String = ""
            ' The database name chooses one of two layouts, compared case-insensitively through
            ' ToLower. For dbzhiban, the department name comes from sb_Department, the type is '4'
            ' and the record maker is personcode. Otherwise the type is '记条', 部门编号 gets the
            ' process code, 责任车间 gets the department code and the maker is personname.
            If Data.DataBase.ToLower() = "dbzhiban" Then
                bmmc = Data.GetOneResult("select cDeptName from dbo.[sb_Department] where cDeptCode='" + SqlStr(pBm) + "'")
                sql = _
                    "insert into 质管(版号,客户名称,品名,返工日期,返工原因,返工类别,部门编号,责任车间,责任工序,责任人,人员编号,制单人) " + _
                    "values('" + SqlStr(bh) + "','" + SqlStr(kh) + "','" + SqlStr(pming) + "',convert(varchar(19), getdate(), 20),'" + SqlStr(fgyy) + "','4','" + SqlStr(pBm) + "','" + SqlStr(bmmc) + "','" + SqlStr(gongxu) + "','" + SqlStr(czzname) + "','" + SqlStr(czz) + "','" + SqlStr(personcode) + "')"
            Else
                bmmc = pBm
                gxmc = gongxu
                ' The responsible process name is looked up in the 人事管理 database by the process
                ' code.
                gxmc = Data.GetOneResult("select 车间部门 from [人事管理].dbo.[公司部门表] where 当前节点编号='" + SqlStr(gongxu) + "'")
                sql = _
                    "insert into 质管(版号,客户名称,品名,返工日期,返工原因,返工类别,部门编号,责任车间,责任工序,责任人,人员编号,制单人) " + _
                    "values('" + SqlStr(bh) + "','" + SqlStr(kh) + "','" + SqlStr(pming) + "',convert(varchar(19), getdate(), 20),'" + SqlStr(fgyy) + "','记条','" + SqlStr(gongxu) + "','" + SqlStr(bmmc) + "','" + SqlStr(gxmc) + "','" + SqlStr(czzname) + "','" + SqlStr(czz) + "','" + SqlStr(personname) + "')"
            End If
            ' The insert's Boolean result is not checked; only exceptions reach the log below.
            Data.ExecuteNoneQuery(sql)
        Catch ex As Exception
            ' The log entry uses the process code as its module name.
            ModAutoSave.AddLog(gongxu, personcode, personname, ModAutoSave.AutoSaveLogRiskLevel.高, "版号:" + bh + ",自动存档，记条时出现错误。" + ex.Message, bh)
        End Try
    End Sub
End Class
