Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' Starts the SQL Server stand-in once for the tests that need it; each test seeds it afresh.
''' </summary>
Public Class ServerFixture
  Implements IDisposable

  Public Const Login As String = "sa"
  Public Const Password As String = "eyeLog-Test1"
  Public ReadOnly Server As SqlServer.Server = New SqlServer.Server(Login, Password, False)

  Public Sub New()
    Seed(False)
    Server.Start(300)
  End Sub

  ''' <summary>Restores the shipped seed, then the given T-SQL, and the server version, and returns a kernel connected to it.</summary>
  Public Function Seed(ByVal sql2000 As Boolean, Optional ByVal more As String = "") As eyeLog.Core.Kernel
    Server.Seed(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.sql")) & more)
    Server.Version = If(sql2000, "8.00.2039", "9.00.1399.06")
    SqlConnection.ClearAllPools()
    Return New eyeLog.Core.Kernel()
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Server.Stop()
  End Sub
End Class

<CollectionDefinition("server")>
Public Class ServerCollection
  Implements ICollectionFixture(Of ServerFixture)
End Class
