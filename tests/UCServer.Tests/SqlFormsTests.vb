' The T-SQL forms that UCServer emits (Database.vb, defBase.vb, defLiveConnection.vb, UCServer.vb),
' run through its own Database helpers on a database of the SQL Server stand-in (stubs/SqlServer)
' made from ucserver.sql. Each test swaps the global Database.dbConn, so the class shares the
' "Database" collection with any other test that uses it.
<Collection("Database")>
Public Class SqlFormsTests
	Implements IDisposable

	Private ReadOnly m_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "sqlforms" & Guid.NewGuid().ToString("N"))
	Private ReadOnly m_Saved As Object = Database.dbConn

	Public Sub New()
		Database.dbConn = Connect("Master")
		Database.dbQuickScalar("Create Database SqlForms ON (NAME=SqlForms, FILENAME = 'c:\data\SqlForms.mdf')  LOG ON (NAME=SqlForms_LOG, FILENAME = 'c:\data\SqlForms.ldf');")
		Database.dbConn = Connect("SqlForms")
		Assert.True(Database.InitDbSql(UCServer.My.Resources.ucserver.ToString))
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Database.dbConn = m_Saved
		IO.Directory.Delete(m_Folder, True)
	End Sub

	' A connection as Database.OpenConnection makes it, to a database in this test's folder.
	Private Function Connect(sDb As String) As Object
		Dim oConn As Object = Activator.CreateInstance(GetType(Database).Assembly.GetType("System.Data.SqlClient.SqlConnection"))
		oConn.ConnectionString = "Server=" & m_Folder & ";MultipleActiveResultSets=True;Integrated Security=SSPI;Database=" & sDb
		oConn.Open()
		Return oConn
	End Function

	Private Function Q(sSql As String) As Object
		Return Database.dbQuickScalar(sSql)
	End Function

	<Fact>
	Public Sub CatalogKnowsCreatedDatabase()
		Database.dbConn = Connect("Master")
		Assert.Equal(1, Q("select count(*) from sys.databases where name='SQLFORMS'"))
		Assert.Equal(0, Q("select count(*) from sys.databases where name='Other'"))
	End Sub

	<Fact>
	Public Sub BracketsCaseGuidsAndBits()
		Dim sId As String = Guid.NewGuid().ToString()
		Q("INSERT INTO [User] (Id, ShortName, Name, PolicyId, Password, ClassType, Settings) VALUES('" & sId & "','SYSTEM','System','10000000-1000-1000-1000-100000000c04','x','UU','<Settings><Hide>1</Hide></Settings>')")
		Dim oId As Object = Q("select Id from [USER] where shortname='system'")
		Assert.IsType(Of Guid)(oId)
		Assert.Equal(sId, oId.ToString())
		Assert.Equal(1, Q("Select count(*) from [USER] where ([USER].Deleted = 'FALSE') AND ([USER].Id = cast('" & sId.ToUpper() & "' as uniqueidentifier))"))
		Assert.Equal(1, Q("select count(*) from [USER] where deleted<>1 and Id = '{" & sId.ToUpper() & "}'"))
		Assert.Equal(False, Q("select Deleted from [User]"))
	End Sub

	<Fact>
	Public Sub TopLikeExistsBatchAndNewId()
		Dim sCompany As String = Guid.NewGuid().ToString()
		Q("insert into Company (Id, DisplayName) values ('" & sCompany & "','Acme, Smith')")
		Q("insert into CompanyWord (CompanyId, Word, ClassType) values ('" & sCompany & "','ACME','WW'); insert into CompanyWord (CompanyId, Word, ClassType) values ('" & sCompany & "','SMITH','WH'); ")
		Assert.Equal(2, Q("select count(*) from CompanyWord where CompanyId=cast('" & sCompany & "' as uniqueidentifier)"))
		Assert.Equal(1, Q("select count(*) from [COMPANY] where EXISTS (select id from CompanyWord cw where cw.CompanyId=Company.Id and cw.Word like 'acm%' and cw.ClassType='WW')"))
		Assert.Equal("SMITH", Q("select top 1 Word from [COMPANYWORD] where ([COMPANYWORD].Word LIKE '%i%') order by [COMPANYWORD].Word Desc"))
		Assert.IsType(Of Guid)(Q("select top 1 Id from CompanyWord"))
	End Sub

	<Fact>
	Public Sub DatesConvertConcatenationAndCase()
		Q("insert into CallHistory (Id, Start, DurationTotal, Flag) values ('" & Guid.NewGuid().ToString() & "','2026/12/14 10:20:30',4000,'A')")
		Assert.Equal(New Date(2026, 12, 14, 10, 20, 30), Q("select Start from CallHistory"))
		Assert.Equal(1, Q("select count(*) from [CALLHISTORY] where ([CALLHISTORY].Start >= cast('2026/12/14' as smalldatetime)) AND ([CALLHISTORY].Start <= cast('2026/12/14 23:59:59' as smalldatetime))"))
		Assert.Equal("#2026/12/14#", Q("select '#' + CONVERT(char(10), Start, 111) + '#' as Collation from [CALLHISTORY] order by Collation desc"))
		Assert.Equal("A|{{Over one hour}}", Q("select CASE WHEN DurationTotal > 3600 THEN 'A|{{Over one hour}}' ELSE 'E|{{Less than one minute}}' END as Collation from [CALLHISTORY]"))
	End Sub

End Class
