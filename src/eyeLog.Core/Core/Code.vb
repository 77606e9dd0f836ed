' Holds the shared naming constants, enumerations and script helpers for a SQL Server
' change-logging setup, along with a Column class that turns one column's planned change into
' ALTER TABLE statements. Each Column keeps its current state (OldStatus) and its target state
' (NewStatus). Setting the target goes through SetInstallAction, which rejects data types that
' Sql.Convert.TypeMask has no mask for. GetScript compares the two states and appends statements
' to a script list owned by the caller. Column reads Schema, Name, HistorySchema and HistoryName
' from a late-bound parent object.
Namespace Core
Public Class Constants
#Region "Prefixes"
    Public Const PFX_SCHEMA As String = "eyeLog"
    Public Const PFX_OLD As String = "old"
    Public Const PFX_NEW As String = "new"
#End Region
#Region "Column Names"
    Public Const COL_KEY As String = "eyeLogGuidKey"
    Public Const COL_CREATED_ON As String = "eyeLogCreatedOn"
    Public Const COL_CREATED_BY_USER As String = "eyeLogCreatedByUser"
    Public Const COL_CREATED_BY_APPLICATION As String = "eyeLogCreatedByApplication"
    Public Const COL_CREATED_BY_MACHINE As String = "eyeLogCreatedByMachine"
    Public Const COL_UPDATED_ON As String = "eyeLogUpdatedOn"
    Public Const COL_UPDATED_BY_USER As String = "eyeLogUpdatedByUser"
    Public Const COL_UPDATED_BY_APPLICATION As String = "eyeLogUpdatedByApplication"
    Public Const COL_UPDATED_BY_MACHINE As String = "eyeLogUpdatedByMachine"
    Public Const COL_UPDATED_AS As String = "eyeLogUpdatedAs"
    Public Const PFX_TRI As String = "eyeLog_TRI_"
    Public Const PFX_TRU As String = "eyeLog_TRU_"
    Public Const PFX_TRD As String = "eyeLog_TRD_"
    Public Const PFX_TRIGGER_DDL As String = "eyeLog_TRIGGER_"
    Public Const SFX_TRIGGER_DDL As String = "_DATABASE_EVENTS"
#End Region
#Region "DDL Event Column Names"
    Public Const COL_ID As String = "eyeLogId"
    Public Const COL_EVENT_TYPE As String = "eyeLogEventType"
    Public Const COL_POST_TIME As String = "eyeLogPostTime"
    Public Const COL_SPID As String = "eyeLogSPID"
    Public Const COL_SERVER_NAME As String = "eyeLogServerName"
    Public Const COL_LOGIN_NAME As String = "eyeLogLoginName"
    Public Const COL_USER_NAME As String = "eyeLogUserName"
    Public Const COL_DATABASE_NAME As String = "eyeLogDatabaseName"
    Public Const COL_SCHEMA_NAME As String = "eyeLogSchemaName"
    Public Const COL_OBJECT_NAME As String = "eyeLogObjectName"
    Public Const COL_OBJECT_TYPE As String = "eyeLogObjectType"
    Public Const COL_COMMAND_TEXT As String = "eyeLogCommandText"
    Public Const COL_RAW_DATA As String = "eyeLogRawData"
#End Region
    ''' <summary>
    ''' The private constructor keeps the class from being created, so its constants, shared methods
    ''' and nested enums are used only through the type name.
    ''' </summary>
    Private Sub New()
    End Sub
#Region "Utility Methods"
    ''' <summary>
    ''' Drops Nothing and empty strings so callers can pass a statement that may be empty without
    ''' checking it first; script itself must not be Nothing.
    ''' </summary>
    Public Shared Sub AddScriptItem(ByVal script As List(Of String), ByVal item As String)
        If item IsNot Nothing AndAlso item.Length > 0 Then script.Add(item)
    End Sub
    ''' <summary>
    ''' Builds a DROP that runs only if the object exists. The trigger and table forms look up
    ''' sysObjects by xtype ('TR' or 'U') and by the OBJECT_ID of the bracketed schema.name, with a
    ''' line break before DROP. For example, Table with "dbo" and "T" gives the check on
    ''' OBJECT_ID('[dbo].[T]'), then a new line, then DROP TABLE [dbo].[T];. The DdlTrigger form
    ''' searches sys.triggers by name with parent_class=0 and does not use the schema. Every other
    ''' type returns Nothing, which AddScriptItem then skips.
    ''' </summary>
    Public Shared Function GetScriptDropObject(ByVal schema As String, ByVal name As String, ByVal type As ObjectTypes) As String
        Dim result As String
        Select Case type
            Case ObjectTypes.Trigger
                result = _
                    String.Format("IF EXISTS (SELECT * FROM sysObjects WHERE xtype='TR' AND id=OBJECT_ID('[{1}].[{2}]')) {0}DROP TRIGGER [{1}].[{2}]", vbNewLine, schema, name)
            Case ObjectTypes.Table
                result = _
                    String.Format("IF EXISTS (SELECT * FROM sysObjects WHERE xtype='U' AND id=OBJECT_ID('[{1}].[{2}]')) {0}DROP TABLE [{1}].[{2}];", vbNewLine, schema, name)
            Case ObjectTypes.DdlTrigger
                result = _
                    String.Format("IF  EXISTS (SELECT * FROM sys.triggers WHERE name = N'{2}' AND parent_class=0) DROP TRIGGER [{2}] ON DATABASE;", vbNewLine, schema, name)
            Case Else
                result = Nothing
        End Select
        Return result
    End Function
#End Region
#Region "Enums"
    Public Enum ObjectTypes
        None
        [Column]
        [Constraint]
        Table
        Trigger
        DdlTrigger
    End Enum
    ''' <summary>
    ''' Each member's value is the plain year number rather than a sequence, so casting to Integer
    ''' gives 2000 or 2005.
    ''' </summary>
    Public Enum SqlVersion
        None = 0
        Sql2000 = 2000
        Sql2005 = 2005
    End Enum
    ''' <summary>
    ''' The implicit values are None=0, Install=1 and Remove=2.
    ''' </summary>
    <Flags()> _
    Public Enum ColumnActions
        None
        Install
        Remove
    End Enum
    <Flags()> _
    Public Enum ColumnStatuses
        None
        Installed
    End Enum
    <Flags()> _
    Public Enum DatabaseStatuses
        None
        Installed
    End Enum
    <Flags()> _
    Public Enum Editions
        Personal = 1
        Standard = 2
        Professional = 4
        IPKG = 8
    End Enum
    ''' <summary>
    ''' Delete is set to 4 so the three actions take separate bits (1, 2, 4), and a combined value
    ''' such as Insert Or Delete = 5 can be taken apart again.
    ''' </summary>
    <Flags()> _
    Public Enum LogActions
        None
        Insert
        Update
        Delete = 4
    End Enum
    ''' <summary>
    ''' The install levels are 1, 2 and 4. Remove is 7, which is the bit pattern of all three
    ''' install levels together.
    ''' </summary>
    <Flags()> _
    Public Enum TableActions
        None
        InstallMinimum
        InstallStandard
        InstallComplete = 4
        Remove = 7
    End Enum
    ''' <summary>
    ''' Complete is 3, the same value as Minimum Or Standard, so here Complete means both lower
    ''' levels.
    ''' </summary>
    <Flags()> _
    Public Enum TableStatuses
        None
        Minimum
        Standard
        Complete = 3
    End Enum
#End Region
End Class
''' <summary>
''' Because _parent is typed as Object, the calls to its Schema, Name, HistorySchema and HistoryName
''' are resolved at run time and fail there if the parent lacks them.
''' </summary>
Public Class Column
    Private _parent As Object
    Private _IsSystemColumn As Boolean
    Private _UpdateOnUpdate As Boolean
    Private _DefaultValue As String
    Private mName As String
    Private mType As String
    Private mLength As Integer
    Private mPrecision As Integer
    Private mScale As Integer
    ''' <summary>
    ''' GetScript emits statements only when mOldStatus and mNewStatus differ.
    ''' </summary>
    Private mOldStatus As Constants.ColumnStatuses
    Private mNewStatus As Constants.ColumnStatuses
    ''' <summary>
    ''' Builds a user column from the current reader row. CStr and CInt fail on DBNull values.
    ''' IsSystemColumn stays False and no default is set, so the column is scripted into the history
    ''' table as an old/new pair.
    ''' </summary>
    Public Sub New(ByVal parent As Object, ByVal row As SqlClient.SqlDataReader)
        If row Is Nothing Then Throw New ArgumentNullException("row")
        Me._parent = parent
        Me.mName = CStr(row("colName"))
        Me.mType = CStr(row("colType"))
        Me.mLength = CInt(row("colLength"))
        Me.mPrecision = CInt(row("colPrecision"))
        Me.mScale = CInt(row("colScale"))
    End Sub
    ''' <summary>
    ''' Builds a column that is always marked as a system column, so it is scripted onto the parent
    ''' table itself. It becomes NOT NULL only when defaultValue is non-empty.
    ''' </summary>
    Public Sub New(ByVal parent As Object, _
        ByVal name As String, ByVal type As String, _
        ByVal length As Integer, ByVal precision As Integer, ByVal scale As Integer, _
        ByVal defaultValue As String, ByVal updateOnUpdate As Boolean)
        Me._parent = parent
        Me.mName = name
        Me.mType = type
        Me._IsSystemColumn = True
        Me._UpdateOnUpdate = updateOnUpdate
        Me.mLength = length
        Me.mPrecision = precision
        Me.mScale = scale
        Me._DefaultValue = defaultValue
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property
    Public ReadOnly Property Type() As String
        Get
            Return Me.mType
        End Get
    End Property
    Public ReadOnly Property Length() As Integer
        Get
            Return Me.mLength
        End Get
    End Property
    Public ReadOnly Property Scale() As Integer
        Get
            Return Me.mScale
        End Get
    End Property
    Public ReadOnly Property Precision() As Integer
        Get
            Return Me.mPrecision
        End Get
    End Property
    Protected Friend Property IsSystemColumn() As Boolean
        Get
            Return Me._IsSystemColumn
        End Get
        Set(ByVal value As Boolean)
            Me._IsSystemColumn = value
        End Set
    End Property
    Public ReadOnly Property UpdateOnUpdate() As Boolean
        Get
            Return Me._UpdateOnUpdate
        End Get
    End Property
    ''' <summary>
    ''' Reports False for every system column, even though ToString writes NULL for a system column
    ''' that has no default.
    ''' </summary>
    Public ReadOnly Property CanBeNull() As Boolean
        Get
            Return Not _IsSystemColumn
        End Get
    End Property
    Public ReadOnly Property DefaultValue() As String
        Get
            Return Me._DefaultValue
        End Get
    End Property
    Public Property OldStatus() As Constants.ColumnStatuses
        Get
            Return Me.mOldStatus
        End Get
        Set(ByVal value As Constants.ColumnStatuses)
            Me.mOldStatus = value
        End Set
    End Property
    ''' <summary>
    ''' The setter never stores the value directly. It maps Installed to Install and None to Remove,
    ''' so an install still passes the data-type check in SetInstallAction.
    ''' </summary>
    Public Property NewStatus() As Constants.ColumnStatuses
        Get
            Return Me.mNewStatus
        End Get
        Set(ByVal value As Constants.ColumnStatuses)
            Select Case value
                Case Constants.ColumnStatuses.Installed
                    SetInstallAction(Constants.ColumnActions.Install)
                Case Constants.ColumnStatuses.None
                    SetInstallAction(Constants.ColumnActions.Remove)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Integer view of NewStatus: 0 becomes None and 1 becomes Installed. Any other number matches
    ''' neither case in the NewStatus setter and leaves the target unchanged.
    ''' </summary>
    Public Property NewStatus2() As Integer
        Get
            Return Me.NewStatus
        End Get
        Set(ByVal value As Integer)
            Me.NewStatus = value
        End Set
    End Property
    Public Sub SetInstallAction(ByVal action As Constants.ColumnActions)
        Select Case action

            Case Constants.ColumnActions.None
                ' Resetting the target to the current state makes GetScript emit nothing for this
                ' column.
                mNewStatus = mOldStatus
            Case Constants.ColumnActions.Install
                ' When no mask exists for the type, the target is set to None and the user is
                ' warned, so no ADD statement is produced for that column.
                If Sql.Convert.TypeMask(Me.mType) IsNot Nothing Then
                    'The column data type is supported
                    mNewStatus = Constants.ColumnStatuses.Installed
                Else
                    'The column data type is not supported
                    mNewStatus = Constants.ColumnStatuses.None
                    MsgBox(String.Format("The column [{0}].[{1}].[{2}] has been skipped due to the following error:{3}- This data type does not support logging", _
                           _parent.Schema, _parent.Name, mName, vbNewLine), MsgBoxStyle.Exclamation)
                End If
            Case Constants.ColumnActions.Remove
                mNewStatus = Constants.ColumnStatuses.None
        End Select
    End Sub
    ''' <summary>
    ''' System columns get one pass with no prefix against the parent table. Other columns get two
    ''' passes, "old" and "new", against the history table, so a column Price yields oldPrice and
    ''' newPrice.
    ''' </summary>
    Public Sub GetScript(ByVal script As List(Of String))
        Dim i As Integer
        Dim prefixes(2) As String
        Dim lastPrefix As Integer
        Dim tableName As String
        Dim schema As String
        If Me._IsSystemColumn Then
            schema = _parent.Schema
            tableName = _parent.Name
            prefixes(0) = Nothing
            lastPrefix = 0
        Else
            schema = _parent.HistorySchema
            tableName = _parent.HistoryName
            prefixes(0) = Constants.PFX_OLD
            prefixes(1) = Constants.PFX_NEW
            lastPrefix = 1
        End If
        If Me.mOldStatus <> Me.mNewStatus Then
            Select Case Me.mNewStatus
                Case Constants.ColumnStatuses.Installed
                    For i = 0 To lastPrefix
                        ' Every "[" in the definition receives the prefix, the constraint name
                        ' included. With a Nothing prefix, String.Format yields just "[", so
                        ' system column definitions pass through unchanged.
                        Constants.AddScriptItem(script, String.Format("ALTER TABLE [{0}].[{1}] ADD {2};", _
                                schema, tableName, Me.ToString.Replace("[", String.Format("[{0}", prefixes(i)))))
                    Next
                Case Constants.ColumnStatuses.None
                    ' Nothing entries are added directly, bypassing AddScriptItem's filter: one
                    ' before the constraint drops and one before the column drops.
                    script.Add(Nothing)
                    For i = 0 To lastPrefix
                        ' The default constraint is dropped before its column, because SQL Server
                        ' will not drop a column that is still bound to a default. For system
                        ' columns the name DF_{table}_{column} matches the one ToString creates.
                        Constants.AddScriptItem(script, String.Format( _
                            "IF EXISTS (SELECT * FROM sysObjects WHERE xtype='D' AND id=OBJECT_ID('[{0}].[DF_{1}_{2}{3}]')){4}ALTER TABLE [{0}].[{1}] DROP CONSTRAINT [DF_{1}_{2}{3}];", _
                                schema, tableName, prefixes(i), Me.mName, vbNewLine _
                        ))
                    Next
                    script.Add(Nothing)
                    For i = 0 To lastPrefix
                        Constants.AddScriptItem(script, String.Format( _
                            "IF EXISTS (SELECT * FROM sysColumns WHERE name='{2}{3}' AND id=OBJECT_ID('[{0}].[{1}]')){4}ALTER TABLE [{0}].[{1}] DROP COLUMN [{2}{3}];", _
                                schema, tableName, prefixes(i), Me.mName, vbNewLine _
                        ))
                    Next
            End Select
        End If
    End Sub
    Public Overrides Function ToString() As String
        ' The type mask receives, in order, the type, Length, "MAX" when Length is -1 or Precision
        ' otherwise, then Precision and Scale.
        Return String.Format("[{0}] {1} {2} {3}", Me.mName, _
            String.Format(Sql.Convert.TypeMask(Me.mType), Me.mType, Me.mLength, IIf(Me.mLength = -1, "MAX", Me.Precision), Me.mPrecision, Me.mScale), _
            IIf(Me._IsSystemColumn, IIf((Me._DefaultValue & "").Length > 0, "NOT NULL", "NULL"), "NULL"), _
            IIf((Me._DefaultValue & "").Length > 0, String.Format("CONSTRAINT [DF_{0}_{1}] DEFAULT {2}", _parent.Name, Me.mName, Me._DefaultValue), Nothing))
    End Function
    ''' <summary>
    ''' Same output as ToString, except the default constraint is named DF_eyeLog_{parent}_{column}
    ''' instead of DF_{parent}_{column}.
    ''' </summary>
    Public Function ToHistoryString() As String
        Return String.Format("[{0}] {1} {2} {3}", Me.mName, _
            String.Format(Sql.Convert.TypeMask(Me.mType), Me.mType, Me.mLength, IIf(Me.mLength = -1, "MAX", Me.Precision), Me.mPrecision, Me.mScale), _
            IIf(Me._IsSystemColumn, IIf((Me._DefaultValue & "").Length > 0, "NOT NULL", "NULL"), "NULL"), _
            IIf((Me._DefaultValue & "").Length > 0, String.Format("CONSTRAINT [DF_{0}_{1}_{2}] DEFAULT {3}", Constants.PFX_SCHEMA, _parent.Name, Me.mName, Me._DefaultValue), Nothing))
    End Function
End Class
End Namespace
