' Models the DDL event log table and database-level trigger for one database of the parent Kernel,
' and builds the SQL script that creates, refreshes or removes them. The constructor settles the
' table's schema and name, either from a stored row or from defaults. It also builds the fixed
' list of system columns and marks as installed those already present in the database. Setting
' NewStatus pushes an install or remove action to every system column when it differs from
' OldStatus. GetScript then appends to a caller-owned list of lines: the trigger drop, the table
' DDL when the status changes, and the trigger creation.
Namespace Core

Public Class Database

#Region " GENERAL "

    Private _parent As eyeLog.Core.Kernel
    Public ReadOnly Property Parent() As eyeLog.Core.Kernel
        Get
            Return Me._parent
        End Get
    End Property

    Public ReadOnly Property Schema() As String
        Get
            Return Me.mSchema
        End Get
    End Property

    Public ReadOnly Property Table() As String
        Get
            Return Me.mTable
        End Get
    End Property

    ''' <summary>
    ''' Same value as Table; both return the stored table name.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return Me.mTable
        End Get
    End Property

#End Region

#Region " Columns "

    ''' <summary>
    ''' Filled once in the constructor with the twelve event columns, in the order the trigger's
    ''' INSERT lists them.
    ''' </summary>
    Public ReadOnly Property SystemColumns() As List(Of Column)
        Get
            Return Me.mSystemColumns
        End Get
    End Property
    Private mSystemColumns As New List(Of Column)

#End Region

#Region " Status "

    Private mSchema As String
    Private mTable As String
    Private mTrigger As String

    ''' <summary>
    ''' Flag set of DDL events; GetScriptTrigger turns each flag into one entry of the trigger's FOR
    ''' list.
    ''' </summary>
    Private mEvents As DDL_EVENTS
    Public Property Events() As DDL_EVENTS
        Get
            Return Me.mEvents
        End Get
        Set(ByVal value As DDL_EVENTS)
            Me.mEvents = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed by the constructor: Installed when a row was given, otherwise None.
    ''' </summary>
    Public ReadOnly Property OldStatus() As Constants.DatabaseStatuses
        Get
            Return Me.mOldStatus
        End Get
    End Property
    Private mOldStatus As Constants.DatabaseStatuses

    Private mNewStatus As Constants.DatabaseStatuses
    Public Property NewStatus() As Constants.DatabaseStatuses
        Get
            Return Me.mNewStatus
        End Get
        Set(ByVal value As Constants.DatabaseStatuses)
            Me.mNewStatus = value
            ' Only a change away from OldStatus pushes an action, so setting the same status again
            ' leaves the columns' actions as they were.
            If Me.mOldStatus <> Me.mNewStatus Then
                Dim pAction As Constants.ColumnActions
                Select Case Me.mNewStatus
                    Case Constants.DatabaseStatuses.None
                        pAction = Constants.ColumnActions.Remove
                    Case Constants.DatabaseStatuses.Installed
                        pAction = Constants.ColumnActions.Install
                End Select
                For Each pColumn As Column In Me.mSystemColumns
                    pColumn.SetInstallAction(pAction)
                Next
            End If
        End Set
    End Property

#End Region

#Region " METHODS "

    ''' <summary>
    ''' A null row means no table is recorded. In that case the default names of the current
    ''' UseSchema are used, and the column lookup below still runs against that name.
    ''' </summary>
    Public Sub New(ByVal parent As eyeLog.Core.Kernel, ByVal row As System.Data.DataRow)
        Me._parent = parent
        ' A missing row means no log table is recorded yet.
        If row Is Nothing Then
            Me.mOldStatus = Constants.DatabaseStatuses.None
            Me.SetDefaultNames()
        Else
            Me.mOldStatus = Constants.DatabaseStatuses.Installed
            Me.mSchema = CStr(row.Item("tblSchema"))
            Me.mTable = CStr(row.Item("tblName"))
        End If
        ' Both statuses start equal, so GetScript emits no table DDL until NewStatus is changed.
        Me.mNewStatus = Me.mOldStatus
        Dim pConnection As System.Data.SqlClient.SqlConnection = eyeLog.Sql.Access.Connection(Me._parent.ConnectionString)
        Dim pCommand As System.Data.SqlClient.SqlCommand = pConnection.CreateCommand
        ' The trigger's INSERT in GetScriptTrigger names these same columns in this same order; a
        ' column added here must be added there as well.
        mSystemColumns.Add(New Column(Me, Constants.COL_EVENT_TYPE, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_POST_TIME, "datetime", 0, 0, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_SPID, "int", 0, 0, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_SERVER_NAME, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_LOGIN_NAME, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_USER_NAME, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_DATABASE_NAME, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_SCHEMA_NAME, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_OBJECT_NAME, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_OBJECT_TYPE, "varchar", 128, 128, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_COMMAND_TEXT, "varchar", -1, 0, 0, Nothing, False))
        mSystemColumns.Add(New Column(Me, Constants.COL_RAW_DATA, "xml", 0, 0, 0, Nothing, False))
        ' Reads the existing columns of the log table from the system catalog views, filtered by
        ' OBJECT_ID. If the table does not exist, OBJECT_ID yields NULL, no rows match, and every
        ' column keeps its initial status.
        Dim cmdString As String = "SELECT C.name AS colName, T.name AS colType, C.length AS colLength, ISNULL(C.prec,0) AS colPrecision, C.xscale AS colScale FROM sysColumns C, sysTypes T WHERE C.xtype=T.xtype AND T.name NOT IN ('sysname', 'id', 'tid', 'empid') AND id = OBJECT_ID(@objectName) ORDER BY colName"
        pCommand.CommandText = cmdString
        ' Builds a three-part name, for example [Sales].[eyeLog].[Sales_DATABASE_EVENTS].
        pCommand.Parameters.AddWithValue("@objectName", String.Format("[{0}].[{1}].[{2}]", Me._parent.InitialCatalog, Me.mSchema, Me.mTable))
        Try
            Dim pReader As System.Data.SqlClient.SqlDataReader = pCommand.ExecuteReader
            Dim pColumn As eyeLog.Core.Column
            ' Each returned column name is compared with every system column. A match marks that
            ' column as already installed, so it needs no action; non-matching catalog columns are
            ' ignored.
            Do While pReader.Read
                For Each pColumn In Me.mSystemColumns
                    If pColumn.Name = pReader.Item("colName") Then
                        pColumn.OldStatus = Constants.ColumnStatuses.Installed
                        pColumn.SetInstallAction(Constants.ColumnActions.None)
                    End If
                Next
            Loop
            pReader.Close()
        Finally
            ' Closing in Finally releases the connection even when the query throws.
            pConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The names of the current UseSchema. With InitialCatalog "Sales" they are
    ''' [eyeLog].[Sales_DATABASE_EVENTS] when UseSchema is set, and [dbo].[eyeLog_Sales_DATABASE_EVENTS]
    ''' otherwise.
    ''' </summary>
    Private Sub SetDefaultNames()
        ' IIf evaluates both branches and returns Object, so both formatted names are always built
        ' and then converted to String on assignment.
        Me.mSchema = IIf(Me._parent.UseSchema, Constants.PFX_SCHEMA, "dbo")
        Me.mTable = IIf(Me._parent.UseSchema, _
                        String.Format("{0}{1}", Me._parent.InitialCatalog, Constants.SFX_TRIGGER_DDL), _
                        String.Format("{0}_{1}{2}", Constants.PFX_SCHEMA, Me._parent.InitialCatalog, Constants.SFX_TRIGGER_DDL))
    End Sub

    ''' <summary>
    ''' Appends the full script for this database to the caller's list; GO and a null entry close
    ''' each batch.
    ''' </summary>
    Public Sub GetScript(ByVal script As System.Collections.Generic.List(Of String))
        ' The header always uses the schema-style name, even when the table lives under dbo.
        Dim pHeader As String = String.Format("--- Table: [{0}].[{1}{2}]", Constants.PFX_SCHEMA, Me._parent.InitialCatalog, Constants.SFX_TRIGGER_DDL)
        ' The header is padded with dashes to 78 characters. With InitialCatalog "Sales" the
        ' header is 43 characters, so 35 dashes follow. A longer header gets none.
        script.Add(String.Format("{0}{1}", pHeader, New String("-"c, Math.Max(0, 78 - pHeader.Length))))
        ' A table not installed yet takes the default names of the current UseSchema; one read
        ' from an existing row keeps the names it was installed under.
        If Me.mOldStatus = Constants.DatabaseStatuses.None Then
            Me.SetDefaultNames()
        End If
        ' The trigger name depends only on InitialCatalog, not on UseSchema, so one drop statement
        ' finds it under either naming.
        Me.mTrigger = String.Format("{0}{1}{2}", Constants.PFX_TRIGGER_DDL, Me._parent.InitialCatalog, Constants.SFX_TRIGGER_DDL)
        ' The trigger is dropped first in every case, so a later CREATE TRIGGER never collides
        ' with an existing one. This also lets a changed Events value take effect even when the
        ' table status is unchanged.
        Constants.AddScriptItem(script, Constants.GetScriptDropObject(Me.mSchema, Me.mTrigger, Constants.ObjectTypes.DdlTrigger))
        script.Add("GO")
        script.Add(Nothing)
        ' Table DDL runs before the trigger is created, so the trigger is only recreated after its
        ' target table exists.
        If Me.mOldStatus <> Me.mNewStatus Then Me.GetScriptTable(script)
        Me.GetScriptTrigger(script)
    End Sub

    ''' <summary>
    ''' Emits nothing unless NewStatus includes Installed; for a removal, the earlier drop leaves
    ''' the database without a trigger.
    ''' </summary>
    Private Sub GetScriptTrigger(ByVal script As System.Collections.Generic.List(Of String))
        Dim pBuffer As New System.Text.StringBuilder
        If (Me.mNewStatus And Constants.DatabaseStatuses.Installed) = Constants.DatabaseStatuses.Installed Then
            Dim pEnumTree As New eyeLog.Tools.EnumTree(GetType(DDL_EVENTS))
            ' Each string from the parsed flag set becomes one event line. Every line ends with a
            ' comma, and the last comma is removed right after the loop.
            Dim pList As List(Of String) = pEnumTree.ParseValue(CULng(Me.mEvents))
            pBuffer.AppendFormat("{0}CREATE TRIGGER [{1}] ON DATABASE FOR", vbNewLine, Me.mTrigger)
            For Each pItem As String In pList
                pBuffer.AppendFormat("{0}   {1},", vbNewLine, pItem)
            Next
            pBuffer.Remove(pBuffer.Length - 1, 1)
            pBuffer.AppendFormat("{0}AS", vbNewLine)
            pBuffer.AppendFormat("{0}DECLARE @RawData XML;", vbNewLine)
            pBuffer.AppendFormat("{0}", vbNewLine)
            pBuffer.AppendFormat("{0}SET @RawData = EVENTDATA()", vbNewLine)
            pBuffer.AppendFormat("{0}", vbNewLine)
            ' The column list and the VALUES list must stay in the same order. Each value is
            ' pulled from the EVENTDATA XML by its element path and converted by SQL Server to the
            ' target column type.
            pBuffer.AppendFormat("{0}INSERT INTO [{1}].[{2}]", vbNewLine, Me.mSchema, Me.mTable)
            pBuffer.AppendFormat("{0}           ([{1}]", vbNewLine, Constants.COL_EVENT_TYPE)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_POST_TIME)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_SPID)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_SERVER_NAME)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_LOGIN_NAME)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_USER_NAME)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_DATABASE_NAME)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_SCHEMA_NAME)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_OBJECT_NAME)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_OBJECT_TYPE)
            pBuffer.AppendFormat("{0}           ,[{1}]", vbNewLine, Constants.COL_COMMAND_TEXT)
            pBuffer.AppendFormat("{0}           ,[{1}])", vbNewLine, Constants.COL_RAW_DATA)
            pBuffer.AppendFormat("{0}       VALUES", vbNewLine)
            pBuffer.AppendFormat("{0}           (@RawData.value('(/EVENT_INSTANCE/EventType)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/PostTime)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/SPID)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/ServerName)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/LoginName)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/UserName)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/DatabaseName)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/SchemaName)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/ObjectName)[1]', 'nvarchar(100)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/ObjectType)[1]', 'nvarchar(100)')", vbNewLine)
            ' Command text is read as nvarchar(max), so long statements are not cut to the 100
            ' characters used for the other fields.
            pBuffer.AppendFormat("{0}           ,@RawData.value('(/EVENT_INSTANCE/TSQLCommand/CommandText)[1]', 'nvarchar(max)')", vbNewLine)
            pBuffer.AppendFormat("{0}           ,@RawData)", vbNewLine)
            Constants.AddScriptItem(script, pBuffer.ToString)
            script.Add("GO")
            script.Add(Nothing)
            ' The trigger is enabled explicitly in its own batch after the CREATE.
            script.Add(String.Format("ENABLE TRIGGER [{0}] ON DATABASE", Me.mTrigger))
            script.Add("GO")
            script.Add(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Writes either the table drop or its full CREATE statement, depending on whether NewStatus
    ''' includes Installed.
    ''' </summary>
    Private Sub GetScriptTable(ByVal script As System.Collections.Generic.List(Of String))
        Dim pBuffer As New System.Text.StringBuilder
        Dim pColumn As Column
        If (Me.mNewStatus And Constants.DatabaseStatuses.Installed) <> Constants.DatabaseStatuses.Installed Then
            pBuffer.AppendLine(Constants.GetScriptDropObject(Me.mSchema, Me.mTable, Constants.ObjectTypes.Table))
            ' Also drops the dbo-style table built from the current name. With the schema name
            ' Sales_DATABASE_EVENTS this targets [dbo].[eyeLog_Sales_DATABASE_EVENTS], the table
            ' name used when UseSchema is off.
            pBuffer.AppendLine(Constants.GetScriptDropObject("dbo", String.Format("{0}_{1}", Constants.PFX_SCHEMA, Me.mTable), Constants.ObjectTypes.Table))
        Else
            pBuffer.AppendFormat("{0}CREATE TABLE [{1}].[{2}] (", vbNewLine, Me.mSchema, Me.mTable)
            ' The identity key column is added here and is not part of SystemColumns.
            pBuffer.AppendFormat("{0}   [{1}] int IDENTITY(1,1) NOT NULL PRIMARY KEY,", vbNewLine, Constants.COL_ID)
            For Each pColumn In Me.mSystemColumns
                ' Every column is marked Install, because a freshly created table needs all of
                ' them regardless of what the constructor found.
                pColumn.SetInstallAction(Constants.ColumnActions.Install)
                pBuffer.AppendFormat("{0}   {1},", vbNewLine, pColumn.ToString)
            Next
            ' Removes the trailing comma left by the last column before the closing parenthesis.
            pBuffer.Remove(pBuffer.Length - 1, 1)
            pBuffer.AppendLine(");")
        End If
        Constants.AddScriptItem(script, pBuffer.ToString)
        script.Add("GO")
        script.Add(Nothing)
    End Sub

#End Region

End Class

End Namespace
