Imports Xunit
Public Class DataTests
    <Fact>
    Public Sub SendCMD_ReturnsOnlyStandardError()
        ' A "net use" line answers on standard output only, so standard error comes back as an
        ' empty string.
        Assert.Equal("", Data.SendCMD("net use ""\\127.0.0.1"" /delete /yes "))
        Assert.Contains("'nosuchcommand' is not recognized as an internal or external command", Data.SendCMD("nosuchcommand /x"))
        ' More standard error than a pipe holds.
        Dim flood As Task(Of String) = Task.Run(Function() Data.SendCMD(String.Join(vbCrLf, Enumerable.Repeat("nosuchcommand", 1000))))
        Assert.True(flood.Wait(30000), "SendCMD hangs")
        ' Splitting on the message gives one piece more than the number of times it occurs: 1000
        ' occurrences give 1001 pieces.
        Assert.Equal(1001, flood.Result.Split({"'nosuchcommand' is not recognized"}, StringSplitOptions.None).Length)
    End Sub

    <Fact>
    Public Sub Queries_ReadTheCatalogGivenToTheConstructor()
        NewCatalog()
        Sqlite("insert into 参数表(参数名称,参数) values(@p0,@p1),(@p2,@p3)", "a", "1", "b", DBNull.Value)
        Assert.Equal("1", Data.GetOneResult("select 参数 from 参数表 where 参数名称='a'"))
        ' A NULL value and a missing row both come back as an empty string.
        Assert.Equal("", Data.GetOneResult("select 参数 from 参数表 where 参数名称='b'"))
        Assert.Equal("", Data.GetOneResult("select 参数 from 参数表 where 参数名称='c'"))
        Dim table As DataTable = Data.GetDataTable("select 参数名称,参数 from 参数表 order by 参数名称")
        Assert.Equal("参数", table.Columns(1).ColumnName)
        ' GetDataTable keeps DBNull, unlike GetOneResult.
        Assert.Equal(New Object() {"1", DBNull.Value}, Column(table, 1))
        Assert.Equal(2, Data.GetDataSet("select 参数名称 from 参数表").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub Queries_NoResultSetGivesNothing_AndAFailureNamesItsContext()
        NewCatalog()
        Assert.Null(Data.GetDataTable("update 参数表 set 参数='x'"))
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() Data.GetDataTable("select * from nosuchtable"))
        Assert.Contains("no such table", ex.Message)
        ' After the database's own text, the message ends with a comma, the connection string, a
        ' comma and the failing statement.
        Assert.EndsWith("," & Data.ConnectionString & ",select * from nosuchtable", ex.Message)
    End Sub

    ''' <summary>
    ''' The three forms of ExecuteNoneQueryMulti, each given the same statements.
    ''' </summary>
    Private Function MultiForms() As List(Of Func(Of String(), Boolean))
        ' These are the ArrayList form, the Hashtable form keyed by position, and the String array
        ' form.
        Return New List(Of Func(Of String(), Boolean)) From {
            Function(sqls) Data.ExecuteNoneQueryMulti(New ArrayList(sqls)),
            Function(sqls)
                Dim table As New Hashtable()
                For i As Integer = 0 To sqls.Length - 1
                    table.Add(i, sqls(i))
                Next
                Return Data.ExecuteNoneQueryMulti(table)
            End Function,
            Function(sqls) Data.ExecuteNoneQueryMulti(sqls)}
    End Function

    <Fact>
    Public Sub ExecuteNoneQueryMulti_EachFormCommitsEverything()
        NewCatalog()
        For Each form As Func(Of String(), Boolean) In MultiForms()
            Assert.True(form({"insert into 参数表(参数名称) values('a')", "insert into 参数表(参数名称) values('b')"}))
        Next
        ' Three forms each add two rows, which makes 6.
        Assert.Equal(6, Sqlite("select * from 参数表").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExecuteNoneQueryMulti_EachFormRollsBackAndThrowsOnAFailure()
        NewCatalog()
        For Each form As Func(Of String(), Boolean) In MultiForms()
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() form({"insert into 参数表(参数名称) values('a')", "insert into nosuchtable values(1)"}))
            Assert.EndsWith(",insert into nosuchtable values(1)", ex.Message)
        Next
        ' The count is 0, so each form's first insert was rolled back. GetOneResult returns it as
        ' the text "0".
        Assert.Equal("0", Data.GetOneResult("select count(*) from 参数表"))
        ' Called with no statements, it returns False.
        Assert.False(Data.ExecuteNoneQueryMulti())
        ' The server can't be reached: the connection's own error is reported.
        Data.Server = "127.0.0.1,1"
        Data.Timeout = 1
        For Each form As Func(Of String(), Boolean) In MultiForms()
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() form({"insert into 参数表(参数名称) values('a')"}))
            Assert.EndsWith("," & Data.ConnectionString & ",", ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub GetFatherDepartments_ByCode_GivesThePathFromTheTop_InBothForms()
        NewCatalog()
        ' D1's parent is the empty string (@p3), which ends the upward walk. D10101 leads to D101,
        ' and D101 leads to D1.
        Sqlite("insert into [人事管理].[公司部门表](当前节点编号,上级节点编号) values(@p0,@p3),(@p1,@p0),(@p2,@p1)", "D1", "D101", "D10101", "")
        Assert.Equal("D1,D101,D10101", Data.GetFatherDepartments_ByCode("D10101"))
        ' The department tree lives in 人事管理, which is attached to every catalog, so a catalog
        ' named DBZhiban sees the same rows.
        NewCatalog("DBZhiban")
        Assert.Equal("D1,D101", Data.GetFatherDepartments_ByCode("D101"))
    End Sub
End Class
