Imports Xunit
''' <summary>
''' Each test builds a fresh catalog through Archive, puts data in with Sqlite, and then checks both
''' the returned value and the tables. The licence server here refuses every serial, so archiving is
''' only followed as far as the licence check.
''' </summary>
Public Class AutoSaveFileTests
    ''' <summary>
    ''' This is the text of the box shown when the licence is refused. It is compared with the texts
    ''' that MessageBoxes captures.
    ''' </summary>
    Private Const Refused As String = "不能使用未经授权的程序，请检查服务器加密狗或者与软件公司联系。"

    ''' <summary>
    ''' A new catalog with 是否使用自动存档 set to the given value.
    ''' </summary>
    Private Function Archive(ByVal isUse As String) As AutoSaveFile
        Dim result As AutoSaveFile = NewCatalog()
        ' Sqlite writes to the file named by Data.DataBase, so the setting must be inserted after
        ' NewCatalog has pointed the library at the new catalog.
        Sqlite("insert into 参数表(参数名称,参数) values(@p0,@p1)", "是否使用自动存档", isUse)
        Return result
    End Function

    Private Sub AddFile(ByVal bh As String, ByVal folder As String, ByVal file As String, ByVal archived As Integer)
        Sqlite("insert into PRDIFQ(IFQ02,IFQ03,IFQ04,IFQ08) values(@p0,@p1,@p2,@p3)", bh, folder, file, archived)
    End Sub

    ''' <summary>
    ''' A job in PRDIFO with the given IFO24, and one pending file of it in PRDIFQ.
    ''' </summary>
    Private Sub AddPendingJob(ByVal bh As String, ByVal flag As Integer)
        Sqlite("insert into PRDIFO(IFO02,IFO24) values(@p0,@p1)", bh, flag)
        ' A file counts as pending when IFQ08 is 0 and it has both a folder and a file name.
        AddFile(bh, "\\srv\jobs\" & bh & "\P01", "a.pdf", 0)
    End Sub

    <Fact>
    Public Sub SetNeedSave_FlagsOnlyJobsWithPendingFiles()
        Dim target As AutoSaveFile = Archive("yes")
        AddPendingJob("B1", 0)
        Sqlite("insert into PRDIFO(IFO02,IFO24) values(@p0,@p1)", "B2", 1)
        ' B2's rows are archived already, or lack a folder or a file name.
        AddFile("B2", "\\srv\jobs\B2\P01", "a.pdf", 1)
        AddFile("B2", "", "a.pdf", 0)
        AddFile("B2", "\\srv\jobs\B2\P01", "", 0)
        Assert.True(target.SetNeedSave("B1", "0", "test"))
        Assert.True(target.SetNeedSave("B2", "0", "test"))
        ' The rows are ordered by IFO02, so they come as B1 then B2. B1 goes from 0 to 1 because
        ' it has a pending file. B2 goes from 1 to 0, so SetNeedSave also clears the flag when no
        ' file qualifies.
        Assert.Equal(New Object() {1, 0}, Column(Sqlite("select IFO24 from PRDIFO order by IFO02"), 0))
    End Sub

    <Fact>
    Public Sub SetNeedSave_LeavesTheJobWhenArchivingIsOff()
        Dim target As AutoSaveFile = Archive("no")
        AddPendingJob("B1", 0)
        ' The call still returns True even though it leaves IFO24 unchanged.
        Assert.True(target.SetNeedSave("B1", "0", "test"))
        Assert.Equal(New Object() {0}, Column(Sqlite("select IFO24 from PRDIFO"), 0))
    End Sub

    <Fact>
    Public Sub SetNeedSave_LogsAFailedUpdate()
        Dim target As AutoSaveFile = Archive("yes")
        ' Dropping IFO24 makes the update fail, which drives the logging path. B1 is never
        ' inserted.
        Sqlite("alter table PRDIFO drop column IFO24")
        Assert.False(target.SetNeedSave("B1", "7", "tester"))
        Dim log As DataRow = Sqlite("select 部门,人员编号,人员,日志,操作对像 from 日志表").Rows(0)
        ' The department is always 包装. The person number and name come from the call's arguments.
        Assert.Equal(New Object() {"包装", "7", "tester"}, log.ItemArray.Take(3).ToArray())
        Assert.StartsWith("版号:B1,自动存档。失败。在更新是否需要存档时出现错误。", log(3))
        Assert.Equal("B1", log(4))
    End Sub

    ''' <summary>
    ''' The rows of PRDIFO and PRDIFQ, to tell whether a call changed them.
    ''' </summary>
    Private Function Jobs() As String
        ' The snapshot joins every row of both tables. If it is equal before and after a call,
        ' nothing was changed, added or removed.
        Return String.Join(";", Sqlite("select * from PRDIFO").Rows.Cast(Of DataRow)().Concat(Sqlite("select * from PRDIFQ").Rows.Cast(Of DataRow)()).Select(Function(row) String.Join(",", row.ItemArray)))
    End Function

    <Fact>
    Public Sub SaveFile_Manual_StopsAtTheRefusedLicence()
        Dim target As AutoSaveFile = Archive("yes")
        AddPendingJob("B1", 1)
        Dim files As New DataTable()
        For Each name As String In {"IFQ02", "IFQ03", "IFQ04", "IFQ07"}
            files.Columns.Add(name)
        Next
        files.Rows.Add("B1", "\\srv\jobs\B1\P01", "a.pdf", "test")
        Dim before As String = Jobs()
        Dim result As Boolean = True
        ' Exactly one box is expected, and the tables stay as they were, so the refusal stops the
        ' save before any write.
        Assert.Equal({Refused}, MessageBoxes(Sub() result = target.SaveFile_Manual("B1", files, "0", "test")))
        Assert.False(result)
        Assert.Equal(before, Jobs())
    End Sub

    <Fact>
    Public Sub SaveFile_Manual_RefusesBeforeTheLicenceWhenArchivingIsOff()
        ' An empty setting counts as off, the same as "no".
        Dim target As AutoSaveFile = Archive("")
        Dim result As Boolean = True
        ' Passing Nothing for the files is harmless because the setting is checked before the
        ' table is used.
        Assert.Equal({"存档失败，系统设置为不使用自动存档。"}, MessageBoxes(Sub() result = target.SaveFile_Manual("B1", Nothing, "0", "test")))
        Assert.False(result)
    End Sub

    <Fact>
    Public Sub SaveFile_Auto_TriesOnlyRecentFlaggedJobsWithNoResult()
        Dim target As AutoSaveFile = Archive("yes")
        ' Jobs at 29 days old are expected to be tried and jobs at 31 days are not, which brackets
        ' the age limit.
        Dim recent As String = Date.Now.AddDays(-29).ToString("yyyy-MM-dd HH:mm:ss")
        Dim insert As String = "insert into PRDIFO(IFO02,IFO10,IFO22,IFO24) values(@p0,@p1,@p2,@p3)"
        Sqlite(insert, "B1", recent, DBNull.Value, 1)
        Sqlite(insert, "OLD", Date.Now.AddDays(-31).ToString("yyyy-MM-dd HH:mm:ss"), DBNull.Value, 1)
        Sqlite(insert, "UNFLAGGED", recent, DBNull.Value, 0)
        ' A non-null IFO22 marks a job that already has a result. Only B1 is recent, flagged and
        ' without a result.
        Sqlite(insert, "TRIED", recent, 0, 1)
        ' SaveFile_Auto shows no box. Its refusal is reported only in the log table.
        Assert.Empty(MessageBoxes(Sub() target.SaveFile_Auto()))
        Dim log As DataTable = Sqlite("select 日志,操作对像 from 日志表")
        Assert.Equal(New Object() {"版号:B1,自动存档失败，程序未经授权。"}, Column(log, 0))
        Assert.Equal(New Object() {"B1"}, Column(log, 1))
        ' IFO22 stays null, so a refused attempt records no result and B1 stays eligible.
        Assert.Equal(New Object() {DBNull.Value}, Column(Sqlite("select IFO22 from PRDIFO where IFO02=@p0", "B1"), 0))
    End Sub
End Class
