-- Tables that AutoSaveFiles reads and writes, with just the columns that its SQL names.
create table 参数表(参数名称 nvarchar(50), 参数 nvarchar(500));
create table PRDIFO(IFO02 nvarchar(50), IFO10 datetime, IFO22 int, IFO23 datetime, IFO24 int);
create table PRDIFQ(IFQ02 nvarchar(50), IFQ03 nvarchar(500), IFQ04 nvarchar(255), IFQ05 nvarchar(50), IFQ06 nvarchar(50), IFQ07 nvarchar(50), IFQ08 int);
create table 日志表(日期 datetime, 部门 nvarchar(50), 人员编号 nvarchar(50), 人员 nvarchar(50), 日志类型 int, 日志 nvarchar(4000), ip地址 nvarchar(50), 操作对像 nvarchar(50));
create table 生产_产品资料主表(版号 nvarchar(50), 客户名称 nvarchar(100), 品名 nvarchar(100));
create table 质管(版号 nvarchar(50), 客户名称 nvarchar(100), 品名 nvarchar(100), 返工日期 datetime, 返工原因 nvarchar(1000), 返工类别 nvarchar(20), 部门编号 nvarchar(50), 责任车间 nvarchar(100), 责任工序 nvarchar(100), 责任人 nvarchar(50), 人员编号 nvarchar(50), 制单人 nvarchar(50));
create table sb_Department(cDeptCode nvarchar(50), cDeptName nvarchar(100));
-- In database 人事管理: the department tree, each node with its parent's code.
create table 公司部门表(当前节点编号 nvarchar(50), 上级节点编号 nvarchar(50), 车间部门 nvarchar(100));
