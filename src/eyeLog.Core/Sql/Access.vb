' Builds a SqlConnection from a non-empty connection string and returns it already open, so the
' caller must close or dispose it.
Imports System.Data.SqlClient

Namespace Sql

Public Class Access

  Public Shared Function Connection(ByVal connectionString As String) As SqlConnection

    If connectionString Is Nothing OrElse connectionString.Length = 0 Then
      Throw New ArgumentException("The ConnectionString is not valid")
    End If

    Dim sqlConnection As New SqlConnection(connectionString)
    sqlConnection.Open()
    Return sqlConnection

  End Function

End Class

End Namespace
