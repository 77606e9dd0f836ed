Imports eyeLog.Core

''' <summary>
''' Joining the "server" collection shares one fixture across these tests, so they run one at a time
''' against the same server and each test reseeds it before use.
''' </summary>
<Collection("server")>
Public Class ApplyTests
  Private ReadOnly fixture As ServerFixture

  Public Sub New(ByVal fixture As ServerFixture)
    Me.fixture = fixture
  End Sub

  ''' <summary>
  ''' Every test reads database state through a kernel opened this way, connected to the local
  ''' server and with Sales selected.
  ''' </summary>
  Private Shared Function Open(ByVal k As Kernel) As Kernel
    k.SetServer("(local)", False, ServerFixture.Login, ServerFixture.Password)
    k.SetDatabase("Sales")
    Return k
  End Function

  Private Shared Function Orders(ByVal k As Kernel) As Table
    Return k.Tables.First(Function(t) t.Name = "Orders")
  End Function

  ''' <summary>Applies the action to Orders, then reads the database again.</summary>
  Private Function Apply(ByVal action As Constants.TableActions, Optional ByVal sql2000 As Boolean = False) As Kernel
    ' Seeding first restores the shipped seed and the server version, so each test starts from the
    ' same state.
    Dim k As Kernel = Open(fixture.Seed(sql2000))
    Orders(k).SetInstallAction(action)
    k.RunScript()
    ' A new kernel is opened after RunScript so the assertions check what reached the server, not
    ' the state still held in memory by k.
    Return Open(New Kernel())
  End Function

  ''' <summary>Runs the saved script batch by batch, as a query tool does; a failing batch throws.</summary>
  Private Shared Sub RunSaved(ByVal k As Kernel)
    Using c As New SqlClient.SqlConnection(k.ConnectionString)
      c.Open()
      ' The script is cut at lines holding only GO, with an optional trailing carriage return;
      ' Multiline makes ^ and $ match at each line, and empty pieces between separators are
      ' skipped below.
      For Each batch As String In Text.RegularExpressions.Regex.Split(k.GetScript(), "^GO\r?$", Text.RegularExpressions.RegexOptions.Multiline)
        If batch.Trim().Length > 0 Then
          Using cmd As New SqlClient.SqlCommand(batch, c)
            cmd.ExecuteNonQuery()
          End Using
        End If
      Next
    End Using
  End Sub

  <Fact>
  Public Sub ApplyMinimumReadsBackMinimum()
    Dim table As Table = Orders(Apply(Constants.TableActions.InstallMinimum))
    Assert.Equal(Constants.TableStatuses.Minimum, table.OldStatus)
    Assert.Equal(Constants.LogActions.Update, table.OldLogging)
  End Sub

  <Fact>
  Public Sub ApplyStandardReadsBackStandardWithHistoryTable()
    Dim table As Table = Orders(Apply(Constants.TableActions.InstallStandard))
    Assert.Equal(Constants.TableStatuses.Standard, table.OldStatus)
    Assert.Equal("eyeLog_Orders", table.HistoryName)
    Assert.Equal(Constants.LogActions.Insert Or Constants.LogActions.Update Or Constants.LogActions.Delete, table.OldLogging)
  End Sub

  <Fact>
  Public Sub RemoveAfterStandardReadsBackNone()
    ' Apply's returned kernel is discarded; the kernel opened next reads the installed Standard
    ' state, so Remove starts from what is really on the server.
    Apply(Constants.TableActions.InstallStandard)
    Dim k As Kernel = Open(New Kernel())
    Orders(k).SetInstallAction(Constants.TableActions.Remove)
    k.RunScript()
    Dim table As Table = Orders(Open(New Kernel()))
    Assert.Equal(Constants.TableStatuses.None, table.OldStatus)
    ' After removal the history name reads back as an empty string, not as the old table name.
    Assert.Equal("", table.HistoryName)
  End Sub

  <Fact>
  Public Sub RemoveFromTableInOtherSchemaDropsItsDefaults()
    ' Invoices sits in a schema other than dbo and carries a logging column bound to a default
    ' constraint; running the saved script batch by batch makes any failing batch throw and fail
    ' the test.
    Dim k As Kernel = Open(fixture.Seed(False, "USE Sales" & vbLf & "GO" & vbLf & "CREATE SCHEMA shop" & vbLf & "GO" & vbLf & _
        "CREATE TABLE [shop].[Invoices] ([InvoiceId] int NOT NULL, [eyeLogCreatedOn] datetime NOT NULL CONSTRAINT [DF_Invoices_eyeLogCreatedOn] DEFAULT GETDATE())" & vbLf & "GO" & vbLf))
    k.Tables.First(Function(t) t.Name = "Invoices").SetInstallAction(Constants.TableActions.Remove)
    RunSaved(k)
    Assert.Equal(Constants.TableStatuses.None, Open(New Kernel()).Tables.First(Function(t) t.Name = "Invoices").OldStatus)
  End Sub

  <Fact>
  Public Sub LoggingInstalledUnderSchemaNamesKeepsThem()
    Dim eyeLogSchema As String = "USE Sales" & vbLf & "GO" & vbLf & "CREATE SCHEMA eyeLog" & vbLf & "GO" & vbLf
    ' Personal edition refuses UseSchema, so the default names would be under dbo; the INSERT
    ' checked below shows the table already installed under the eyeLog schema keeps its names.
    Dim k As Kernel = Open(fixture.Seed(False, eyeLogSchema & "CREATE TABLE [eyeLog].[Sales_DATABASE_EVENTS] ([eyeLogId] int NOT NULL)" & vbLf & "GO" & vbLf))
    ' Only Events changes, so NewStatus stays at OldStatus; GetScript then rebuilds the trigger
    ' without scripting the table again.
    k.Database.Events = DDL_EVENTS.DDL_TABLE_EVENTS
    Assert.Contains("INSERT INTO [eyeLog].[Sales_DATABASE_EVENTS]", k.GetScript())
    RunSaved(k)
    Assert.Equal("eyeLog", Open(New Kernel()).Database.Schema)

    ' Here the history table already exists under the eyeLog schema, and the Standard install must
    ' insert into it there.
    k = Open(fixture.Seed(False, eyeLogSchema & "CREATE TABLE [eyeLog].[Orders] ([oldAmount] decimal(10,2) NULL, [newAmount] decimal(10,2) NULL)" & vbLf & "GO" & vbLf))
    Orders(k).SetInstallAction(Constants.TableActions.InstallStandard)
    Assert.Contains("INSERT INTO [eyeLog].[Orders]", k.GetScript())
  End Sub

  <Fact>
  Public Sub DatabaseLevelLoggingReadsBackInstalled()
    Dim k As Kernel = Open(fixture.Seed(False))
    ' Moving from None to Installed makes GetScript script the table creation as well as the
    ' trigger for the chosen events.
    k.Database.NewStatus = Constants.DatabaseStatuses.Installed
    k.Database.Events = DDL_EVENTS.DDL_TABLE_EVENTS Or DDL_EVENTS.CREATE_VIEW
    k.RunScript()
    Dim database As Database = Open(New Kernel()).Database
    Assert.Equal(Constants.DatabaseStatuses.Installed, database.OldStatus)
    ' Without UseSchema the default names put the table under dbo with the eyeLog_ prefix and the
    ' catalog name.
    Assert.Equal("eyeLog_Sales_DATABASE_EVENTS", database.Table)
  End Sub

  <Fact>
  Public Sub Sql2000SkipsDatabaseLevelLoggingInSummaryScriptAndApply()
    ' The seeded version is SQL Server 2000, so database-level logging stays out of the summary
    ' and the script, while table logging still applies.
    Dim k As Kernel = Open(fixture.Seed(True))
    Orders(k).SetInstallAction(Constants.TableActions.InstallStandard)
    Assert.DoesNotContain("Database-level", k.GetSummary())
    Assert.DoesNotContain("DATABASE_EVENTS", k.GetScript())
    k.RunScript()
    Assert.Equal(Constants.TableStatuses.Standard, Orders(Open(New Kernel())).OldStatus)
  End Sub
End Class
