Imports eyeLog.Core

<Collection("server")>
Public Class KernelTests
  Private ReadOnly fixture As ServerFixture

  Public Sub New(ByVal fixture As ServerFixture)
    Me.fixture = fixture
  End Sub

  ''' <summary>
  ''' Seeding comes before connecting so each test gets a fresh seed and the chosen version; no
  ''' database is opened here.
  ''' </summary>
  Private Function Connect(Optional ByVal sql2000 As Boolean = False) As Kernel
    Dim k As Kernel = fixture.Seed(sql2000)
    k.SetServer("(local)", False, ServerFixture.Login, ServerFixture.Password)
    Return k
  End Function

  <Fact>
  Public Sub VersionInfoNamesCoreAndApplication()
    Assert.Contains("Core Engine Version : 1.00 (Build 000)", Kernel.GetVersionInfo())
  End Sub

  ''' <summary>
  ''' Two separate groups, AB and CD, with no member covering every flag (A Or B Or C Or D would be
  ''' 15).
  ''' </summary>
  <Flags>
  Private Enum TwoGroups
    A = 1
    B = 2
    AB = 3
    C = 4
    D = 8
    CD = 12
  End Enum

  <Fact>
  Public Sub EventsTreeNeedsOneMemberHoldingAllOthers()
    Assert.Equal("DDL_DATABASE_LEVEL_EVENTS", New Tools.EnumTree(GetType(DDL_EVENTS)).RootNode.Caption)
    ' EnumTree needs a single root member holding all others, which DDL_EVENTS has and this enum
    ' lacks.
    Assert.Throws(Of ArgumentException)(Function() New Tools.EnumTree(GetType(TwoGroups)))
  End Sub

  <Fact>
  Public Sub MadeUpLicenseKeyIsRefusedAndEditionStaysPersonal()
    Dim k As New Kernel()
    ' ThrowsAny also accepts types derived from ArgumentException; the edition must stay Personal
    ' after the refusal.
    Assert.ThrowsAny(Of ArgumentException)(Sub() k.Register(4, "12345678-9abc-def0-1234-56789abcdef0"))
    Assert.Equal(Constants.Editions.Personal, k.Edition)
  End Sub

  <Fact>
  Public Sub ConnectListsSeededDatabases()
    Dim k As Kernel = Connect()
    ' Seed(False) sets version 9.00.1399.06, which the kernel reads as SQL Server 2005.
    Assert.Equal(Constants.SqlVersion.Sql2005, k.Version)
    ' The list holds exactly the two seeded databases, in name order.
    Assert.Equal({"Inventory", "Sales"}, k.Databases.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
  End Sub

  <Fact>
  Public Sub RefusedLoginAndUnsupportedVersionRaiseErrors()
    Dim k As Kernel = fixture.Seed(False)
    Dim e As SqlClient.SqlException = Assert.Throws(Of SqlClient.SqlException)(Sub() k.SetServer("(local)", False, ServerFixture.Login, "wrong"))
    ' 18456 is the number SQL Server gives a failed login.
    Assert.Equal(18456, e.Number)
    ' A 10.x server is rejected with InvalidOperationException instead of a SqlException, after a
    ' successful login.
    fixture.Server.Version = "10.00.1600.22"
    Assert.Throws(Of InvalidOperationException)(Sub() k.SetServer(".", False, ServerFixture.Login, ServerFixture.Password))
  End Sub

  <Fact>
  Public Sub OpenDatabaseReadsTablesColumnsAndStatus()
    Dim k As Kernel = Connect()
    k.SetDatabase("Sales")
    Assert.Equal({"Customers", "Orders"}, k.Tables.Select(Function(t) t.Name))
    Dim customers As Table = k.Tables(0)
    Assert.Equal(Constants.TableStatuses.None, customers.OldStatus)
    Assert.Equal({"Created", "CustomerId", "Email", "Name", "Notes"}, customers.UserColumns.Select(Function(c) c.Name))
    ' Columns come back in name order, so index 3 is Name; Length counts bytes, two per nvarchar
    ' character, while Precision holds the character count.
    Dim name As Column = customers.UserColumns(3)
    Assert.Equal({"nvarchar", "100", "50"}, {name.Type, CStr(name.Length), CStr(name.Precision)})
    Assert.Equal(Constants.DatabaseStatuses.None, k.Database.OldStatus)
  End Sub

  <Fact>
  Public Sub PersonalEditionRefusesCompleteAndSchemas()
    Dim k As Kernel = Connect()
    k.SetDatabase("Sales")
    ' Tables(1) is Orders; Personal edition refuses both the Complete install and schemas.
    Assert.Throws(Of ArgumentException)(Sub() k.Tables(1).SetInstallAction(Constants.TableActions.InstallComplete))
    Assert.Throws(Of ArgumentException)(Sub() k.UseSchema = True)
  End Sub

  <Fact>
  Public Sub SummaryAndScriptShowTheChosenActions()
    Dim k As Kernel = Connect()
    k.SetDatabase("Sales")
    k.Tables(1).SetInstallAction(Constants.TableActions.InstallMinimum)
    Dim summary As String = k.GetSummary()
    ' The summary names the database as catalog@server.
    Assert.Contains("- Database                : Sales@(local)", summary)
    Assert.Contains("   - Strategy: Leave (None)", summary)
    Assert.Contains("   - [dbo].[Orders]: Minimum", summary)
    Dim script As String = k.GetScript()
    Assert.Contains("USE Sales;", script)
    ' Minimum adds a creation-time column with a default constraint and an update-only trigger on
    ' Orders.
    Assert.Contains("ALTER TABLE [dbo].[Orders] ADD [eyeLogCreatedOn] datetime NOT NULL CONSTRAINT [DF_Orders_eyeLogCreatedOn] DEFAULT GETDATE();", script)
    Assert.Contains("CREATE TRIGGER [eyeLog_TRU_Orders] ON [dbo].[Orders] AFTER UPDATE AS", script)
  End Sub
End Class
