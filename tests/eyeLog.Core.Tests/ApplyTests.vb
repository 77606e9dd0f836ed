Imports eyeLog.Core

<Collection("server")>
Public Class ApplyTests
  Private ReadOnly fixture As ServerFixture

  Public Sub New(ByVal fixture As ServerFixture)
    Me.fixture = fixture
  End Sub

  Private Function Open(ByVal k As Kernel) As Kernel
    k.SetServer("(local)", False, ServerFixture.Login, ServerFixture.Password)
    k.SetDatabase("Sales")
    Return k
  End Function

  Private Shared Function Orders(ByVal k As Kernel) As Table
    Return k.Tables.First(Function(t) t.Name = "Orders")
  End Function

  ''' <summary>Applies the action to Orders, then reads the database again.</summary>
  Private Function Apply(ByVal action As Constants.TableActions, Optional ByVal sql2000 As Boolean = False) As Kernel
    Dim k As Kernel = Open(fixture.Seed(sql2000))
    Orders(k).SetInstallAction(action)
    k.RunScript()
    Return Open(New Kernel())
  End Function

  <Fact>
  Public Sub ApplyMinimumReadsBackMinimum()
    Dim orders As Table = ApplyTests.Orders(Apply(Constants.TableActions.InstallMinimum))
    Assert.Equal(Constants.TableStatuses.Minimum, orders.OldStatus)
    Assert.Equal(Constants.LogActions.Update, orders.OldLogging)
  End Sub

  <Fact>
  Public Sub ApplyStandardReadsBackStandardWithHistoryTable()
    Dim orders As Table = ApplyTests.Orders(Apply(Constants.TableActions.InstallStandard))
    Assert.Equal(Constants.TableStatuses.Standard, orders.OldStatus)
    Assert.Equal("eyeLog_Orders", orders.HistoryName)
    Assert.Equal(Constants.LogActions.Insert Or Constants.LogActions.Update Or Constants.LogActions.Delete, orders.OldLogging)
  End Sub
End Class
