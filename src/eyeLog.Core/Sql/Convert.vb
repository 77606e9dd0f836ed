' Maps SQL Server type names to composite format strings that write out a column type, using a
' shared table filled on the first read of TypeMask.
Imports System

Namespace Sql

Public Class Convert

  Private Shared mDataTypes As Collections.Generic.SortedList(Of String, String)

  Public Shared ReadOnly Property TypeMask(ByVal dataType As String) As String
    Get

      ' Nothing until first use; after that every call reads the same table.
      If mDataTypes Is Nothing Then
        mDataTypes = New Collections.Generic.SortedList(Of String, String)
        mDataTypes.Add("bigint", "{0}")
        mDataTypes.Add("bit", "{0}")
        mDataTypes.Add("datetime", "{0}")
        mDataTypes.Add("float", "{0}")
        mDataTypes.Add("int", "{0}")
        mDataTypes.Add("money", "{0}")
        mDataTypes.Add("real", "{0}")
        mDataTypes.Add("smalldatetime", "{0}")
        mDataTypes.Add("smallint", "{0}")
        mDataTypes.Add("smallmoney", "{0}")
        mDataTypes.Add("sql_variant", "{0}")
        mDataTypes.Add("sysname", "{0}")
        mDataTypes.Add("timestamp", "{0}")
        mDataTypes.Add("tinyint", "{0}")
        mDataTypes.Add("uniqueidentifier", "{0}")
        mDataTypes.Add("xml", "{0}")
        ' {0} takes the type name and {1} to {4} take later format arguments, so
        ' String.Format("{0}({3},{4})", "decimal", 0, 0, 18, 2) gives "decimal(18,2)".
        mDataTypes.Add("binary", "{0}({1})")
        mDataTypes.Add("char", "{0}({1})")
        mDataTypes.Add("nchar", "{0}({1})")
        mDataTypes.Add("decimal", "{0}({3},{4})")
        mDataTypes.Add("numeric", "{0}({3},{4})")
        mDataTypes.Add("nvarchar", "{0}({2})")
        mDataTypes.Add("varbinary", "{0}({2})")
        mDataTypes.Add("varchar", "{0}({2})")
      End If

      ' Keys must match exactly, so "INT" or a name not listed gives Nothing.
      If mDataTypes.ContainsKey(dataType) Then
        Return mDataTypes(dataType)
      End If

      Return Nothing

    End Get
  End Property

End Class

End Namespace
