Option Explicit On

Imports eyeLog.Core.Constants
Imports eyeLog.Sql.Access
Imports System.Text

Namespace Core
''' <summary>
''' Models one database table's eyeLog state. The constructor reads what is installed now from the
''' SQL Server catalog into the Old values. SetInstallAction, NewStatus and SetLogging choose the
''' target state. GetScript then writes T-SQL that moves the table from the old state to the new
''' one: system columns, a history table, and insert, update and delete triggers.
''' </summary>
Public Class Table

#Region "Private fields and constructor"
    Private _parent As Kernel

    Private mSchema As String
    Private mName As String
    Private _HistorySchema As String
    Private _HistoryName As String

    ''' <summary>
    ''' User columns arrive sorted by name from the catalog query. System columns are keyed by name,
    ''' so the SortedList enumerates them in key order, not in the order they are added.
    ''' </summary>
    Private mUserColumns As New List(Of Column)
    Private mSystemColumns As New SortedList(Of String, Column)

    ''' <summary>
    ''' Both values are captured once from the database in the constructor and never change
    ''' afterwards.
    ''' </summary>
    Private mOldStatus As TableStatuses
    Private mOldLogging As LogActions

    ''' <summary>
    ''' Target trigger mask. SetInstallAction overwrites it, so SetLogging must be called after
    ''' SetInstallAction to take effect.
    ''' </summary>
    Private mNewLogging As LogActions

    ''' <summary>
    ''' The row must supply tblSchema, tblName, tblSchemaHistory and tblNameHistory. Concatenating
    ''' "" turns a DBNull history value into an empty string, which the later Length checks treat as
    ''' "no history table".
    ''' </summary>
    Public Sub New(ByVal parent As Kernel, ByVal row As DataRow)
        Dim cnn As SqlClient.SqlConnection
        Dim Command As SqlClient.SqlCommand
        Dim Script As String
        Dim R As SqlClient.SqlDataReader
        Dim C As Column
        Dim TempCount As Integer

        _parent = parent
        mSchema = CStr(row("tblSchema"))
        mName = CStr(row("tblName"))
        _HistorySchema = CStr(row("tblSchemaHistory") & "")
        _HistoryName = CStr(row("tblNameHistory") & "")

        ' --- Creating a connection
        cnn = Connection(_parent.ConnectionString)
        Command = cnn.CreateCommand

        ' --- Preconfiguring system columns
        mSystemColumns.Add(COL_KEY, New Column(Me, COL_KEY, "uniqueidentifier", 0, 0, 0, "NEWID()", False))
        mSystemColumns.Add(COL_CREATED_ON, New Column(Me, COL_CREATED_ON, "datetime", 0, 0, 0, "GETDATE()", False))
        mSystemColumns.Add(COL_CREATED_BY_USER, New Column(Me, COL_CREATED_BY_USER, "varchar", 50, 50, 0, "SUSER_SNAME()", False))
        mSystemColumns.Add(COL_CREATED_BY_APPLICATION, New Column(Me, COL_CREATED_BY_APPLICATION, "varchar", 50, 50, 0, "'?'", False))
        mSystemColumns.Add(COL_CREATED_BY_MACHINE, New Column(Me, COL_CREATED_BY_MACHINE, "varchar", 50, 50, 0, "HOST_NAME()", False))
        mSystemColumns.Add(COL_UPDATED_ON, New Column(Me, COL_UPDATED_ON, "datetime", 0, 0, 0, "GETDATE()", True))
        mSystemColumns.Add(COL_UPDATED_BY_USER, New Column(Me, COL_UPDATED_BY_USER, "varchar", 50, 50, 0, "SUSER_SNAME()", True))
        mSystemColumns.Add(COL_UPDATED_BY_APPLICATION, New Column(Me, COL_UPDATED_BY_APPLICATION, "varchar", 50, 50, 0, "'?'", True))
        mSystemColumns.Add(COL_UPDATED_BY_MACHINE, New Column(Me, COL_UPDATED_BY_MACHINE, "varchar", 50, 50, 0, "HOST_NAME()", True))
        mSystemColumns.Add(COL_UPDATED_AS, New Column(Me, COL_UPDATED_AS, "char", 1, 1, 0, "'C'", True))

        ' --- Reading the table structure
        Script = "SELECT C.name AS colName, T.name AS colType, C.length AS colLength, ISNULL(C.prec,0) AS colPrecision, C.xscale AS colScale FROM sysColumns C, sysTypes T WHERE C.xtype=T.xtype AND T.name NOT IN ('sysname', 'id', 'tid', 'empid') AND id = OBJECT_ID(@objectName) ORDER BY colName"
        ' Returns name, type, length, precision and scale for each column of the table, excluding
        ' a few alias types. OBJECT_ID resolves the bracketed catalog.schema.name text that is
        ' passed as a parameter.
        Command.CommandText = Script
        Command.Parameters.AddWithValue("@objectName", String.Format("[{0}].[{1}].[{2}]", _parent.InitialCatalog, mSchema, mName))
        R = Command.ExecuteReader()
        Do While R.Read
            C = New Column(Me, R)
            ' A prefixed column replaces the Column just built with the preconfigured one. The
            ' SortedList indexer throws if a prefixed name is not one of the ten keys.
            If R("colName").ToString.StartsWith(PFX_SCHEMA) Then
                C = mSystemColumns(CStr(R("colName")))
                C.OldStatus = ColumnStatuses.Installed
                C.SetInstallAction(ColumnActions.None)
            Else
                mUserColumns.Add(C)
            End If
        Loop
        R.Close()

        ' --- Reading the history structure
        If Not _HistoryName Is Nothing AndAlso _HistoryName.Length > 0 Then
            ' In the history table, a column named with PFX_OLD or PFX_NEW plus a user column's
            ' name marks that user column as installed. Columns without either prefix are ignored.
            Script = "SELECT name AS colName FROM sysColumns WHERE id = OBJECT_ID(@objectName)"
            Command.CommandText = Script
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@objectName", String.Format("[{0}].[{1}].[{2}]", _parent.InitialCatalog, _HistorySchema, _HistoryName))
            R = Command.ExecuteReader()
            Do While R.Read
                Dim PrefixedName As String
                Dim colName As String

                PrefixedName = CStr(R("colName"))
                If PrefixedName.StartsWith(PFX_OLD) Then
                    colName = PrefixedName.Remove(0, PFX_OLD.Length)
                ElseIf PrefixedName.StartsWith(PFX_NEW) Then
                    colName = PrefixedName.Remove(0, PFX_NEW.Length)
                Else
                    colName = Nothing
                End If
                If Not colName Is Nothing Then
                    ' When nothing matches, For Each leaves C on the last column, so the name test
                    ' on the next check confirms a real match. The Nothing assignment covers an
                    ' empty list.
                    C = Nothing
                    For Each C In mUserColumns
                        If C.Name = colName Then Exit For
                    Next
                    If C IsNot Nothing AndAlso C.Name = colName Then
                        C.OldStatus = ColumnStatuses.Installed
                        C.SetInstallAction(ColumnActions.None)
                    End If
                End If
            Loop
            R.Close()
        End If
        ' --- Reading the log structure
        Script = "SELECT ISNULL((SELECT 1 FROM sysObjects WHERE xtype='TR' AND name=@insertTrigger),0)+ISNULL((SELECT 2 FROM sysObjects WHERE xtype='TR' AND name=@updateTrigger),0)+ISNULL((SELECT 4 FROM sysObjects WHERE xtype='TR' AND name=@deleteTrigger),0)"
        ' Adds 1, 2 and 4 for each trigger that exists. For example, insert and delete triggers
        ' alone give 5. The file lacks Option Strict, so the Integer converts implicitly to
        ' LogActions.
        Command.CommandText = Script
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@insertTrigger", String.Format("{0}{1}", PFX_TRI, mName))
        Command.Parameters.AddWithValue("@updateTrigger", String.Format("{0}{1}", PFX_TRU, mName))
        Command.Parameters.AddWithValue("@deleteTrigger", String.Format("{0}{1}", PFX_TRD, mName))
        mOldLogging = CInt(Command.ExecuteScalar)

        ' --- Checking the table status to know if the system columns are installed
        TempCount = 0
        ' Any installed system column other than the key yields Minimum. A non-empty history name
        ' adds Standard. With only the key installed and no history table, the status is None.
        For Each C In mSystemColumns.Values
            If C.OldStatus = ColumnStatuses.Installed AndAlso C.Name <> COL_KEY Then TempCount += 1
        Next
        mOldStatus = CType(IIf(TempCount > 0, TableStatuses.Minimum, TableStatuses.None) Or IIf(Not _HistoryName Is Nothing AndAlso _HistoryName.Length > 0, TableStatuses.Standard, TableStatuses.None), TableStatuses)

        ' Sets every column's action to None and copies mOldLogging, so until the caller changes
        ' something, the new state mirrors what is installed.
        SetInstallAction(TableActions.None)

        ' --- Cleaning
        cnn.Close()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Unbracketed "schema.name", for example "dbo.Orders".
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Return String.Format("{0}.{1}", mSchema, mName)
        End Get
    End Property

    Public ReadOnly Property Parent() As Kernel
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property Schema() As String
        Get
            Return mSchema
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property HistorySchema() As String
        Get
            Return _HistorySchema
        End Get
    End Property

    Public ReadOnly Property HistoryName() As String
        Get
            Return _HistoryName
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, so changes made by callers affect the scripts produced.
    ''' </summary>
    Public ReadOnly Property UserColumns() As List(Of Column)
        Get
            Return mUserColumns
        End Get
    End Property

    Public ReadOnly Property SystemColumns() As SortedList(Of String, Column)
        Get
            Return mSystemColumns
        End Get
    End Property

    Public ReadOnly Property OldStatus() As TableStatuses
        Get
            Return mOldStatus
        End Get
    End Property

    Public Property NewStatus() As TableStatuses
        Get
            ' Computed on every read from the columns' new statuses. Minimum comes from installed
            ' system columns other than the key, and Standard comes from any installed user
            ' column. InstallStandard therefore reads back as Standard alone, because it removes
            ' the system columns.
            Dim C As Column
            Dim TempCountSystem As Integer
            Dim TempCountUser As Integer
            Dim R As TableStatuses

            For Each C In mSystemColumns.Values
                If C.NewStatus = ColumnStatuses.Installed AndAlso C.Name <> COL_KEY Then
                    TempCountSystem += 1
                End If
            Next

            For Each C In mUserColumns
                If C.NewStatus = ColumnStatuses.Installed Then
                    TempCountUser += 1
                End If
            Next

            R = CType(IIf(TempCountSystem > 0, TableStatuses.Minimum, TableStatuses.None) Or IIf(TempCountUser > 0, TableStatuses.Standard, TableStatuses.None), TableStatuses)

            Return R

        End Get
        Set(ByVal value As TableStatuses)
            ' Only the four listed values act. Any other value changes nothing.
            Select Case value
                Case TableStatuses.None
                    SetInstallAction(TableActions.Remove)
                Case TableStatuses.Minimum
                    SetInstallAction(TableActions.InstallMinimum)
                Case TableStatuses.Standard
                    SetInstallAction(TableActions.InstallStandard)
                Case TableStatuses.Complete
                    ' Checked here too, so an unsupported request fails before any column is
                    ' touched.
                    If _parent.Edition = Constants.Editions.Personal Then
                        Throw New ArgumentException("eyeLog Personal Edition does not support Complete install")
                    End If
                    SetInstallAction(TableActions.InstallComplete)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Integer view of NewStatus. The setter casts without validation, so a number outside the four
    ''' cases is ignored.
    ''' </summary>
    Public Property NewStatus2() As Integer
        Get
            Return CInt(NewStatus)
        End Get
        Set(ByVal value As Integer)
            NewStatus = CType(value, TableStatuses)
        End Set
    End Property

    Public ReadOnly Property OldLogging() As LogActions
        Get
            Return mOldLogging
        End Get
    End Property

    Public ReadOnly Property NewLogging() As LogActions
        Get
            Return mNewLogging
        End Get
    End Property


#End Region

#Region "Methods to change the object"

    ''' <summary>
    ''' Maps one table action to a single action for all system columns, a single action for all
    ''' user columns, and a trigger mask. Minimum installs system columns only, with no logging.
    ''' Standard installs user columns only, logging all three events. Complete installs both.
    ''' Remove drops both.
    ''' </summary>
    Public Sub SetInstallAction(ByVal action As TableActions)
        Dim C As Column
        Dim NewActionSystem As ColumnActions
        Dim NewActionUser As ColumnActions

        Select Case action
            Case TableActions.None
                NewActionSystem = ColumnActions.None
                NewActionUser = ColumnActions.None
                ' None restores the mask read from the database.
                mNewLogging = mOldLogging
            Case TableActions.InstallMinimum
                NewActionSystem = ColumnActions.Install
                NewActionUser = ColumnActions.Remove
                mNewLogging = LogActions.None
            Case TableActions.InstallStandard
                NewActionSystem = ColumnActions.Remove
                NewActionUser = ColumnActions.Install
                mNewLogging = LogActions.Insert Or LogActions.Update Or LogActions.Delete
            Case TableActions.InstallComplete
                If _parent.Edition = Constants.Editions.Personal Then
                    Throw New ArgumentException("eyeLog Personal Edition does not support Complete install")
                End If
                NewActionSystem = ColumnActions.Install
                NewActionUser = ColumnActions.Install
                mNewLogging = LogActions.Insert Or LogActions.Update Or LogActions.Delete
            Case TableActions.Remove
                NewActionSystem = ColumnActions.Remove
                NewActionUser = ColumnActions.Remove
                mNewLogging = LogActions.None
        End Select
        For Each C In mSystemColumns.Values
            C.SetInstallAction(NewActionSystem)
        Next
        For Each C In mUserColumns
            ' A failure on one user column is shown in a message box and the loop goes on with the
            ' rest. Failures on system columns are not caught and propagate.
            Try
                C.SetInstallAction(NewActionUser)
            Catch ex As Exception
                ' {0} is the line break, {1} the column name, {2} the error text.
                MsgBox(String.Format("Error on column [{1}]:{0}{2}", vbCrLf, C.Name, ex.Message))
            End Try
        Next

    End Sub

    Public Sub SetLogging(ByVal onInsert As Boolean, ByVal onUpdate As Boolean, ByVal onDelete As Boolean)
        ' Replaces the mask that SetInstallAction chose. For example, (True, False, True) gives
        ' Insert Or Delete.
        mNewLogging = CType(IIf(onInsert, LogActions.Insert, LogActions.None) Or _
            IIf(onUpdate, LogActions.Update, LogActions.None) Or _
            IIf(onDelete, LogActions.Delete, LogActions.None), LogActions)
    End Sub

#End Region

#Region "Installation scripts"

    ''' <summary>
    ''' Appends this table's full script in order: header, system columns, history table, then
    ''' triggers. Each step reads NewStatus and mNewLogging as they are when it runs.
    ''' </summary>
    Public Sub GetScript(ByVal script As List(Of String))
        Dim Header As String
        Dim C As Column

        Header = String.Format("--- Table: [{0}].[{1}]", mSchema, mName)
        ' Pads the header with dashes to 78 characters. A 30-character header gets 48 dashes, and
        ' one longer than 78 gets none.
        script.Add(String.Format("{0}{1}", Header, New String("-"c, Math.Max(0, 78 - Header.Length))))

        ' --- Installing or removing the GuidKey column
        C = mSystemColumns(COL_KEY)
        ' Overrides the key column's earlier action. The key is installed whenever the target is
        ' not None, even for Standard, where the other system columns are removed, because the
        ' triggers join and log by the key.
        C.SetInstallAction(CType(IIf(NewStatus <> TableStatuses.None, ColumnActions.Install, ColumnActions.Remove), ColumnActions))

        ' --- Recreating table if necessary
        For Each C In mSystemColumns.Values
            ' System column changes come before the history table and triggers, which refer to
            ' these columns.
            C.GetScript(script)
        Next

        GetScriptLogging(script)
        GetScriptTriggers(script)

    End Sub

    ''' <summary>
    ''' Three cases. If Standard is not wanted, an existing history table is dropped. If Standard is
    ''' wanted and no history table exists, one is created. If both are true, only the user column
    ''' scripts are added, and those go straight into script rather than into Logging.
    ''' </summary>
    Private Sub GetScriptLogging(ByVal script As List(Of String))
        Dim C As Column
        Dim Logging As New StringBuilder
        Dim SchemaHistory As String
        Dim NameHistory As String

        ' --- Sistemo tutte le colonne
        C = New Column(Me, COL_UPDATED_AS, "char", 1, 0, 0, "'I'", True)

        ' --- Creating the table history
        If (NewStatus And TableStatuses.Standard) <> TableStatuses.Standard Then
            If Not _HistoryName Is Nothing AndAlso _HistoryName.Length > 0 Then
                ' --- La tabella deve essere eliminate per un cambio di STATUS
                Logging.AppendLine(GetScriptDropObject(_HistorySchema, _HistoryName, ObjectTypes.Table))
            End If
        Else
            If _HistoryName Is Nothing OrElse _HistoryName.Length = 0 Then
                ' The naming must match GetScriptTriggers. With UseSchema, the history table is
                ' PFX_SCHEMA.name. Without it, dbo.Orders gives [dbo].[PFX_SCHEMA_Orders].
                If _parent.UseSchema Then
                    SchemaHistory = PFX_SCHEMA
                    NameHistory = mName
                Else
                    SchemaHistory = mSchema
                    NameHistory = String.Format("{0}_{1}", PFX_SCHEMA, mName)
                End If

                Logging.AppendFormat("{0}CREATE TABLE [{1}].[{2}] (", ControlChars.CrLf, SchemaHistory, NameHistory)
                Logging.AppendFormat("{0}   {1},", vbCrLf, mSystemColumns(COL_KEY).ToHistoryString)
                Logging.AppendFormat("{0}   {1},", vbCrLf, mSystemColumns(COL_UPDATED_ON).ToHistoryString)
                Logging.AppendFormat("{0}   {1},", vbCrLf, mSystemColumns(COL_UPDATED_BY_USER).ToHistoryString)
                Logging.AppendFormat("{0}   {1},", vbCrLf, mSystemColumns(COL_UPDATED_BY_MACHINE).ToHistoryString)
                Logging.AppendFormat("{0}   {1},", vbCrLf, c.ToHistoryString)
                For Each c In mUserColumns
                    If c.NewStatus = ColumnStatuses.Installed Then
                        ' Each installed user column appears twice, as old and as new, by
                        ' inserting the prefix after each "[" in its history definition.
                        Logging.AppendFormat("{0}   {1},", vbCrLf, c.ToHistoryString.Replace("[", String.Format("[{0}", PFX_OLD)))
                        Logging.AppendFormat("{0}   {1},", vbCrLf, c.ToHistoryString.Replace("[", String.Format("[{0}", PFX_NEW)))
                    End If
                Next
                ' Every appended line ends with a comma, and at least five lines are always
                ' written, so the last character removed is always a comma.
                Logging.Remove(Logging.Length - 1, 1) ' Removes the last comma
                Logging.AppendLine(");")
            Else
                ' --- La tabella deve essere mantenuta sicuramente aggiorno solo le colonne
                For Each c In mUserColumns
                    c.GetScript(script)
                Next
            End If

        End If

        AddScriptItem(script, Logging.ToString)

    End Sub

    ''' <summary>
    ''' For each of the insert, update and delete triggers, this drops any existing trigger and then
    ''' creates a new one when the target calls for it. T-SQL requires CREATE TRIGGER to start its
    ''' own batch, so each drop and each create is followed by GO.
    ''' </summary>
    Private Sub GetScriptTriggers(ByVal script As List(Of String))
        Dim C As Column
        Dim NameHistory As String
        Dim SchemaHistory As String
        Dim SystemColumns As String
        Dim UserColumnsValue As String

        ' --- Gathering the new columns
        Dim Triggers As New StringBuilder
        Dim UserColumnsNew As New StringBuilder

        ' A history table that is kept stays under the names it was installed under.
        If Not _HistoryName Is Nothing AndAlso _HistoryName.Length > 0 Then
            ' An existing history table keeps its recorded names. Otherwise the names follow the
            ' same rule GetScriptLogging uses to create the table.
            SchemaHistory = _HistorySchema
            NameHistory = _HistoryName
        ElseIf _parent.UseSchema Then
            SchemaHistory = PFX_SCHEMA
            NameHistory = mName
        Else
            SchemaHistory = mSchema
            NameHistory = String.Format("{0}_{1}", PFX_SCHEMA, mName)
        End If

        For Each C In mUserColumns
            If C.NewStatus = ColumnStatuses.Installed Then
                ' Builds a format template rather than a list. Columns A and B give "{0}A,{0}B,".
                ' Formatting it with PFX_NEW, "D." or "" then yields prefixed names, and the
                ' trailing comma runs into SystemColumns.
                UserColumnsNew.AppendFormat("{0}{1},", "{0}", C.Name)
            End If
        Next

        SystemColumns = String.Format("{0},{1},{2},{3},{4}", COL_KEY, COL_UPDATED_ON, COL_UPDATED_BY_USER, COL_UPDATED_BY_MACHINE, COL_UPDATED_AS)
        ' Template for the system values. {1} prefixes the key with a row alias and {0} is the
        ' action letter. Formatting with "U" and "I." gives "I.key" followed by the updated-on,
        ' user and machine default expressions, then 'U'.
        UserColumnsValue = String.Format("{0},{1},{2},{3},{4}", String.Format("{0}{1}", "{1}", COL_KEY), mSystemColumns(COL_UPDATED_ON).DefaultValue, mSystemColumns(COL_UPDATED_BY_USER).DefaultValue, mSystemColumns(COL_UPDATED_BY_MACHINE).DefaultValue, "'{0}'")

        ' --- Ensuring to drop the trigger
        AddScriptItem(script, GetScriptDropObject(mSchema, String.Format("{0}{1}", PFX_TRI, mName), ObjectTypes.Trigger))

        ' --- Creating the Insert trigger
        script.Add("GO")
        script.Add(Nothing)

        ' The insert trigger exists only when Standard is wanted and the Insert bit is set.
        ' Otherwise the drop alone removes any old trigger.
        If (NewStatus And TableStatuses.Standard) = TableStatuses.Standard AndAlso (mNewLogging And LogActions.Insert) = LogActions.Insert Then
            Triggers = New StringBuilder

            ' --- Insert
            Triggers.AppendFormat("{0}CREATE TRIGGER [{1}{3}] ON [{2}].[{3}] AFTER INSERT AS", vbCrLf, PFX_TRI, mSchema, mName)
            Triggers.AppendFormat("{0}BEGIN", vbCrLf)
            Triggers.AppendFormat("{0}   SET NOCOUNT ON;", vbCrLf)
            ' Copies each inserted row's new values into the history table with action letter I.
            Triggers.AppendFormat("{0}   INSERT INTO [{1}].[{2}] ({3}{4})", vbCrLf, SchemaHistory, NameHistory, String.Format(UserColumnsNew.ToString, PFX_NEW), SystemColumns)
            Triggers.AppendFormat("{0}   SELECT {1}{2}", vbCrLf, String.Format(UserColumnsNew.ToString, ""), String.Format(UserColumnsValue, "I", ""))
            Triggers.AppendFormat("{0}   FROM Inserted;", vbCrLf)
            Triggers.AppendFormat("{0}END;", vbCrLf)
            AddScriptItem(script, Triggers.ToString)
            script.Add("GO")
            script.Add(Nothing)
        End If

        ' --- Ensuring to drop the trigger
        AddScriptItem(script, GetScriptDropObject(mSchema, String.Format("{0}{1}", PFX_TRU, mName), ObjectTypes.Trigger))

        ' --- Creating the Update trigger
        script.Add("GO")
        script.Add(Nothing)
        ' An update trigger is needed whenever anything is installed. Minimum stamps the
        ' updated-by columns, and Standard with the Update bit adds history rows. Either part may
        ' appear alone.
        If NewStatus <> TableStatuses.None Then
            Triggers = New StringBuilder

            ' --- Update
            Triggers.AppendFormat("{0}CREATE TRIGGER [{1}{3}] ON [{2}].[{3}] AFTER UPDATE AS", vbCrLf, PFX_TRU, mSchema, mName)
            Triggers.AppendFormat("{0}BEGIN", vbCrLf)
            Triggers.AppendFormat("{0}   SET NOCOUNT ON;", vbCrLf)
            If (NewStatus And TableStatuses.Minimum) = TableStatuses.Minimum Then
                Triggers.AppendFormat("{0}   UPDATE [{1}].[{2}] SET ", vbCrLf, mSchema, mName)
                For Each C In mSystemColumns.Values
                    If C.NewStatus = ColumnStatuses.Installed AndAlso C.UpdateOnUpdate Then
                        ' Updated-as is set to 'U' on update. The other stamp columns take their
                        ' default expressions, such as GETDATE().
                        Triggers.AppendFormat("{0}      {1}={2},", vbCrLf, C.Name, IIf(C.Name = COL_UPDATED_AS, "'U'", C.DefaultValue))
                    End If
                Next
                ' Removes the comma after the last SET assignment.
                Triggers.Remove(Triggers.Length - 1, 1)
                Triggers.AppendFormat("{0}   WHERE {1} IN (SELECT {1} FROM Inserted);", vbCrLf, COL_KEY)
            End If
            If (NewStatus And TableStatuses.Standard) = TableStatuses.Standard AndAlso (mNewLogging And LogActions.Update) = LogActions.Update Then
                ' The history row gets old values from Deleted, new values from Inserted, and the
                ' system values with the key taken from I.
                Triggers.AppendFormat("{0}      INSERT INTO [{1}].[{2}] ({3}{4}{5})", vbCrLf, SchemaHistory, NameHistory, String.Format(UserColumnsNew.ToString, PFX_OLD), String.Format(UserColumnsNew.ToString, PFX_NEW), SystemColumns)
                Triggers.AppendFormat("{0}      SELECT {1}{2}{3} ", vbCrLf, String.Format(UserColumnsNew.ToString, "D."), String.Format(UserColumnsNew.ToString, "I."), String.Format(UserColumnsValue, "U", "I."))
                ' Pairs each row's before and after images by key.
                Triggers.AppendFormat("{0}      FROM Inserted I FULL OUTER JOIN Deleted D ON I.{1}=D.{1};", vbCrLf, COL_KEY)
            End If

            Triggers.AppendFormat("{0}END;", vbCrLf)
            AddScriptItem(script, Triggers.ToString)
            script.Add("GO")
            script.Add(Nothing)
        End If

        ' --- Ensuring to drop the trigger
        AddScriptItem(script, GetScriptDropObject(mSchema, String.Format("{0}{1}", PFX_TRD, mName), ObjectTypes.Trigger))

        ' --- Creating the Delete trigger
        script.Add("GO")
        script.Add(Nothing)
        ' The delete trigger needs Standard and the Delete bit. It records only the old values,
        ' with action letter D.
        If (NewStatus And TableStatuses.Standard) = TableStatuses.Standard AndAlso (mNewLogging And LogActions.Delete) = LogActions.Delete Then
            Triggers = New StringBuilder
            ' --- Delete
            Triggers.AppendFormat("{0}CREATE TRIGGER [{1}{3}] ON [{2}].[{3}] AFTER DELETE AS", vbCrLf, PFX_TRD, mSchema, mName)
            Triggers.AppendFormat("{0}BEGIN", vbCrLf)
            Triggers.AppendFormat("{0}   SET NOCOUNT ON;", vbCrLf)
            Triggers.AppendFormat("{0}   INSERT INTO [{1}].[{2}] ({3}{4})", vbCrLf, SchemaHistory, NameHistory, String.Format(UserColumnsNew.ToString, PFX_OLD), SystemColumns)
            ' No alias is needed here because Deleted is the only source in the FROM clause.
            Triggers.AppendFormat("{0}   SELECT {1}{2}", vbCrLf, String.Format(UserColumnsNew.ToString, ""), String.Format(UserColumnsValue, "D", ""))
            Triggers.AppendFormat("{0}   FROM Deleted;", vbCrLf)
            Triggers.AppendFormat("{0}END;", vbCrLf)
            AddScriptItem(script, Triggers.ToString)
            script.Add("GO")
            script.Add(Nothing)
        End If

    End Sub

#End Region

End Class
End Namespace
