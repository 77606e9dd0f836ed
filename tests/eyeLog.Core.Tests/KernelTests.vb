Imports eyeLog.Core

<Collection("server")>
Public Class KernelTests
  Private ReadOnly fixture As ServerFixture

  Public Sub New(ByVal fixture As ServerFixture)
    Me.fixture = fixture
  End Sub

  Private Function Connect(Optional ByVal sql2000 As Boolean = False) As Kernel
    Dim k As Kernel = fixture.Seed(sql2000)
    k.SetServer("(local)", False, ServerFixture.Login, ServerFixture.Password)
    Return k
  End Function

  <Fact>
  Public Sub ConnectListsSeededDatabases()
    Dim k As Kernel = Connect()
    Assert.Equal(Constants.SqlVersion.Sql2005, k.Version)
    Assert.Equal({"Inventory", "Sales"}, k.Databases.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
  End Sub

  <Fact>
  Public Sub OpenDatabaseReadsTablesColumnsAndStatus()
    Dim k As Kernel = Connect()
    k.SetDatabase("Sales")
    Assert.Equal({"Customers", "Orders"}, k.Tables.Select(Function(t) t.Name))
    Dim customers As Table = k.Tables(0)
    Assert.Equal(Constants.TableStatuses.None, customers.OldStatus)
    Assert.Equal({"Created", "CustomerId", "Email", "Name", "Notes"}, customers.UserColumns.Select(Function(c) c.Name))
    Dim name As Column = customers.UserColumns(3)
    Assert.Equal({"nvarchar", "100", "50"}, {name.Type, CStr(name.Length), CStr(name.Precision)})
    Assert.Equal(Constants.DatabaseStatuses.None, k.Database.OldStatus)
  End Sub

  <Fact>
  Public Sub RefusedLoginRaisesError()
    Dim k As Kernel = fixture.Seed(False)
    Dim e As SqlClient.SqlException = Assert.Throws(Of SqlClient.SqlException)(Sub() k.SetServer("(local)", False, ServerFixture.Login, "wrong"))
    Assert.Equal(18456, e.Number)
  End Sub
End Class
