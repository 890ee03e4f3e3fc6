' Builds a new SQLite database file for each test and runs the data classes against it: the
' settings table, lookup lists, counters, next codes, both login classes and the attribute-driven
' object manager. MakeDatabase finds the file through the DB:Sql or DB:Security app setting,
' deletes it and reopens it empty before running the setup script, so each test starts with only
' the rows from its own script. Tests that change process-wide state, the config switch and the
' thread principal, restore it in a Finally block.
Imports System.Configuration
Imports System.Linq
Imports System.Security.Principal
Imports System.Threading
Imports CSLA
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' The SQL Server classes of CSLA, each on a database the test makes in the file that the
''' test project's appSettings DB:Sql or DB:Security names.
''' </summary>
Public Class CSLADatabaseTests

  <DBTable("Parts")> _
  Public Class DBPart
    ''' <summary>
    ''' ID is the key that must be set before a single-row retrieve; Name is required and starts
    ''' empty, while Price and InStock may be null.
    ''' </summary>
    <DBPrimaryKey("ID")> Public ID As Integer
    <DBRequired("Name")> Public Name As String = ""
    <DBNullable("Price")> Public Price As Double
    <DBNullable("InStock")> Public InStock As Boolean
  End Class

  Private Shared Sub MakeDatabase(ByVal name As String, ByVal sql As String)
    ' The setting is expected to read Data Source=path; removing that prefix leaves the file path
    ' to delete.
    Dim connection As String = ConfigurationManager.AppSettings("DB:" & name)
    ' File.Delete does nothing when the file is absent, and opening the connection below creates a
    ' new empty file.
    IO.File.Delete(connection.Replace("Data Source=", ""))
    Using cn As New SqliteConnection(connection)
      cn.Open()
      ' An empty script leaves a database with no tables, which the login test uses to make the
      ' next login fail.
      If sql = "" Then Return
      Using cm As SqliteCommand = cn.CreateCommand()
        cm.CommandText = sql
        cm.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  <Fact()> _
  Public Sub ConfigReadsTheNamedSettingsTable()
    MakeDatabase("Sql", "create table Settings (SettingName nvarchar(50), SettingValue nvarchar(50));" &
      "insert into Settings values ('Theme', 'Dark'); insert into Settings values ('Rows', '20');")
    ' The switch is shared by the whole process, so it is turned off again in Finally, whatever
    ' the asserts do.
    ActiveTransferBuffer.ConfigEnabled = True
    Try
      Dim Config As ActiveConfig = ActiveConfig.Current
      Assert.Equal(2, Config.Count)
      Assert.Equal("Dark", Config("Theme"))
      Assert.Equal("20", Config("Rows"))
    Finally
      ActiveTransferBuffer.ConfigEnabled = False
    End Try
  End Sub

  <Fact()> _
  Public Sub LookupListsTheNamedParentsRowsSortedAfterTheBlank()
    MakeDatabase("Sql", "create table LookupVrste (ID int, Naziv nvarchar(50)); create table Lookups (ID int, Naziv nvarchar(50), VrstaID int);" &
      "insert into LookupVrste values (1, 'Colour'); insert into LookupVrste values (2, 'Size');" &
      "insert into Lookups values (10, 'Red', 1); insert into Lookups values (11, 'Blue', 1); insert into Lookups values (12, 'Large', 2);")
    ' Asks for the Colour group with a leading blank entry keyed 0 and shown as (none); only rows
    ' with VrstaID 1 belong to it, so Large is left out, and the rest sort by name, Blue before
    ' Red.
    Dim List As ActiveLookupEx = ActiveLookupEx.FetchList("Sql", "Colour", True, "0", "(none)")
    Assert.Equal("0=(none),11=Blue,10=Red", String.Join(",", List.BindableList.Cast(Of DictionaryEntry).Select(Function(e) e.Key & "=" & e.Value)))
  End Sub

  <Fact()> _
  Public Sub NextNumberReturnsTheCounterAndStoresItPlusOne()
    MakeDatabase("Sql", "create table Counters (NextInvoice int); insert into Counters values (41);")
    ' The first call returns the stored 41 and writes 42 back, so the second call returns 42.
    Assert.Equal(41, ActiveNextNumber.NewNumber("Sql", "Counters", "NextInvoice").ID)
    Assert.Equal(42, ActiveNextNumber.NewNumber("Sql", "Counters", "NextInvoice").ID)
  End Sub

  <Fact()> _
  Public Sub NextCodeFillsTheFirstGapOrFollowsTheLast()
    MakeDatabase("Sql", "create table Items (Code nvarchar(10)); insert into Items values ('AB004'); insert into Items values ('AB001');" &
      "insert into Items values ('AB002'); insert into Items values ('XY001');")
    ' AB has 001, 002 and 004, so the first gap, 003, is used; XY has only 001, so the next one,
    ' 002, is returned; each result is five characters, the prefix plus three digits.
    Assert.Equal("AB003", ActiveNextCode.NextCode("Sql", "Items", "Code", "AB", 5).Code)
    Assert.Equal("XY002", ActiveNextCode.NextCode("Sql", "Items", "Code", "XY", 5).Code)
  End Sub

  <Fact()> _
  Public Sub LoginWithTheRightPasswordGivesTheUsersRoles()
    MakeDatabase("Security", "create table Users (Username nvarchar(20), Password nvarchar(20)); create table Roles (Username nvarchar(20), Role nvarchar(20));" &
      "insert into Users values ('ann', 'secret'); insert into Roles values ('ann', 'Clerk'); insert into Roles values ('bob', 'Admin');")
    ' The principal belongs to the thread and would carry into later tests, so it is saved here
    ' and restored in Finally.
    Dim Prior As IPrincipal = Thread.CurrentPrincipal
    Try
      Security.ActiveBusinessPrincipal.Login("ann", "secret")
      Assert.True(Thread.CurrentPrincipal.Identity.IsAuthenticated)
      Assert.Equal("ann", Thread.CurrentPrincipal.Identity.Name)
      Assert.True(Thread.CurrentPrincipal.IsInRole("Clerk"))
      Assert.False(Thread.CurrentPrincipal.IsInRole("Admin"))
      ' A wrong password leaves an unauthenticated principal without the earlier roles, rather
      ' than keeping the previous login.
      Security.ActiveBusinessPrincipal.Login("ann", "wrong")
      Assert.False(Thread.CurrentPrincipal.Identity.IsAuthenticated)
      Assert.False(Thread.CurrentPrincipal.IsInRole("Clerk"))
      ' The Security database is recreated with no tables, so Login throws, and the principal must
      ' still not hold Clerk.
      MakeDatabase("Security", "")
      Assert.ThrowsAny(Of Exception)(Sub() Security.ActiveBusinessPrincipal.Login("ann", "secret"))
      Assert.False(Thread.CurrentPrincipal.IsInRole("Clerk"))
    Finally
      Thread.CurrentPrincipal = Prior
    End Try
  End Sub

  <Fact()> _
  Public Sub LoginExReadsRolesThroughUserRoles()
    ' Here roles come through the UserRoles link table: ann links to role 1, Clerk, and bob links
    ' to role 2, Admin.
    MakeDatabase("Security", "create table Users (ID int, Username nvarchar(20), Password nvarchar(20)); create table Roles (ID int, RoleName nvarchar(20));" &
      "create table UserRoles (UserID int, RoleID int); insert into Users values (1, 'ann', 'secret'); insert into Users values (2, 'bob', 'pw');" &
      "insert into Roles values (1, 'Clerk'); insert into Roles values (2, 'Admin'); insert into UserRoles values (1, 1); insert into UserRoles values (2, 2);")
    Dim Prior As IPrincipal = Thread.CurrentPrincipal
    Try
      Security.ActiveBusinessPrincipalEx.Login("ann", "secret")
      Assert.True(Thread.CurrentPrincipal.Identity.IsAuthenticated)
      Assert.True(Thread.CurrentPrincipal.IsInRole("Clerk"))
      Assert.False(Thread.CurrentPrincipal.IsInRole("Admin"))
    Finally
      Thread.CurrentPrincipal = Prior
    End Try
  End Sub

  <Fact()> _
  Public Sub ObjectManagerCreatesAddsAndRetrievesByPrimaryKey()
    MakeDatabase("Sql", "")
    ' SqlObjectManager takes CSLA's SqlConnection, whose name System.Data also holds.
    Dim cn As Object = Activator.CreateInstance(GetType(SqlObjectManager).Assembly.GetType("System.Data.SqlClient.SqlConnection"), ConfigurationManager.AppSettings("DB:Sql"))
    ' cn is typed Object, so Open is resolved at run time.
    cn.Open()
    Try
      Dim Manager As New SqlObjectManager(cn)
      ' Creates the Parts table from DBPart's attributes before any rows are added.
      Manager.CreateTableForObject(New DBPart)
      Manager.AddToRepository(New DBPart With {.ID = 1, .Name = "Bolt", .Price = 0.25})
      ' The apostrophe in O'Ring checks that text is quoted correctly on the way in and on the way
      ' out.
      Manager.AddToRepository(New DBPart With {.ID = 2, .Name = "O'Ring", .Price = 1.5, .InStock = True})
      ' Only the key is set; RetrieveObject fills the other fields from the stored row.
      Dim Part As New DBPart With {.ID = 2}
      Manager.RetrieveObject(Part)
      Assert.Equal("O'Ring", Part.Name)
      Assert.Equal(1.5, Part.Price)
      Assert.True(Part.InStock)
      ' A new part keeps the default ID of 0 and counts as having no key, so the retrieve is
      ' refused with exactly this message.
      Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Manager.RetrieveObject(New DBPart))
      Assert.Equal("All primary key properties must be set before retrieving a unique row.", ex.Message)
    Finally
      cn.Close()
    End Try
  End Sub

End Class
