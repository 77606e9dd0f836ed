' Holds the connection settings for one SQL Server and one of its databases. It detects the server
' version, lists the databases and loads the database-level and per-table logging objects, then
' turns their chosen statuses into a T-SQL script that is either returned as text or executed in
' one transaction. The expected order is Register (optional), then SetServer (which also fills the
' database list), then SetDatabase, then GetSummary, GetScript or RunScript. _csb is the shared
' state every method reads its connection string from. SetServer and GetDatabases reset its
' catalog to master, so SetDatabase must come after them. Progress is reported through the four
' events during both loading and scripting.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Data.Common
Imports eyeLog.Core
Imports eyeLog.Core.Constants
Imports eyeLog.Sql
Imports eyeLog.Sql.Access
Imports eyeLog.Tools

Namespace Core

  Public Class Kernel

    ''' <summary>
    ''' Free-text status messages, e.g. before each server round trip and after a script commits or
    ''' fails.
    ''' </summary>
    Public Event OnNotify(ByVal sender As Object, ByVal e As NotifyEventArgs)
    ''' <summary>
    ''' The progress events form a triple: PreProcess opens a phase with its total count, Process
    ''' reports the 1-based step within it, and PostProcess closes it.
    ''' </summary>
    Public Event OnPreProcess(ByVal sender As Object, ByVal e As ProgressEventArgs)
    Public Event OnProcess(ByVal sender As Object, ByVal e As ProgressEventArgs)
    Public Event OnPostProcess(ByVal sender As Object, ByVal e As ProgressEventArgs)

    ''' <summary>
    ''' Stays Personal unless Register accepts a code, and the edition gates data sources, schema
    ''' use and script header lines.
    ''' </summary>
    Private _edition As Editions = Editions.Personal

    ''' <summary>
    ''' Single source of the connection string: data source, credentials, catalog and optional
    ''' attach file all live here and are read back by the properties.
    ''' </summary>
    Private _csb As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder
    ''' <summary>
    ''' Set only by SetServer from the server's reported version; the schema rules below depend on
    ''' it.
    ''' </summary>
    Private mVersion As SqlVersion
    ''' <summary>
    ''' The same instance is cleared and refilled by GetDatabases, so a caller holding the reference
    ''' sees the new list.
    ''' </summary>
    Private mDatabases As DataTable = New DataTable
    ''' <summary>
    ''' Assigned only on Sql2005 by SetDatabase and set to Nothing otherwise; the summary and script
    ''' test it before using it.
    ''' </summary>
    Private mDatabase As Database
    Private mTables As New List(Of Table)

    Private mUseSchema As Boolean
    ''' <summary>
    ''' Set by SetDatabase on Sql2005 only, from a live SCHEMA_ID lookup; it drives CreatesSchema
    ''' and DropsSchema.
    ''' </summary>
    Private mSchemaFound As Boolean

    Public ReadOnly Property Edition() As Editions
      Get
        Return _edition
      End Get
    End Property

    Public ReadOnly Property DataSource() As String
      Get
        Return _csb.DataSource
      End Get
    End Property

    Public ReadOnly Property InitialCatalog() As String
      Get
        Return _csb.InitialCatalog
      End Get
    End Property

    Public ReadOnly Property Version() As SqlVersion
      Get
        Return mVersion
      End Get
    End Property

    Public ReadOnly Property Database() As Database
      Get
        Return mDatabase
      End Get
    End Property

    Public ReadOnly Property Tables() As List(Of Table)
      Get
        Return mTables
      End Get
    End Property

    Public ReadOnly Property ConnectionString() As String
      Get
        Return _csb.ConnectionString
      End Get
    End Property

    Public ReadOnly Property Databases() As DataTable
      Get
        Return mDatabases
      End Get
    End Property

    Public Property UseSchema() As Boolean
      Get
        Return mUseSchema
      End Get
      Set(ByVal value As Boolean)
        ' Turning schemas on is refused on Sql2000, and on Sql2005 for the Personal edition;
        ' turning them off is always accepted. SetServer writes mUseSchema directly and so
        ' bypasses these checks.
        If value Then
          Select Case mVersion
            Case SqlVersion.Sql2000
              Throw New ArgumentException("eyeLog does not support schemas on this version of SQL Server")
            Case SqlVersion.Sql2005
              If _edition = Editions.Personal Then
                Throw New ArgumentException("eyeLog Personal Edition does not support schemas")
              End If
          End Select
        End If
        mUseSchema = value
      End Set
    End Property

    Public ReadOnly Property NewStatus() As TableStatuses
      Get
        ' The statuses are ORed together, so the result holds every flag any table requests; an
        ' empty table list gives the enum's zero value.
        Dim k As TableStatuses
        For Each t As Table In mTables
          k = k Or t.NewStatus
        Next
        Return k
      End Get
    End Property

    ''' <summary>
    ''' The eyeLog schema is created only on Sql2005 when it is missing and some table needs Standard
    ''' logging or database logging becomes Installed.
    ''' </summary>
    Private ReadOnly Property CreatesSchema() As Boolean
      Get
        ' Example: on Sql2005 with no schema found, a single table whose new status carries the
        ' Standard flag is enough to return True. When that flag is absent, mDatabase is read, so
        ' SetDatabase must have run first.
        Return mVersion = SqlVersion.Sql2005 AndAlso Not mSchemaFound AndAlso _
          ((Me.NewStatus And TableStatuses.Standard) = TableStatuses.Standard OrElse mDatabase.NewStatus = DatabaseStatuses.Installed)
      End Get
    End Property

    ''' <summary>
    ''' The eyeLog schema is dropped only if it existed before, no table still needs Standard logging
    ''' and the database-level table does not stay in it.
    ''' </summary>
    Private ReadOnly Property DropsSchema() As Boolean
      Get
        ' The last clause keeps the schema while the database-level table is Installed inside
        ' PFX_SCHEMA, because dropping the schema would fail or remove that table's home.
        Return mVersion <> SqlVersion.Sql2000 AndAlso mSchemaFound AndAlso _
          (Me.NewStatus And TableStatuses.Standard) <> TableStatuses.Standard AndAlso _
          Not (mDatabase.NewStatus = DatabaseStatuses.Installed AndAlso mDatabase.Schema = PFX_SCHEMA)
      End Get
    End Property

#Region "Public shared methods section"

    Public Shared Function GetVersionInfo() As String
      Dim sb As Text.StringBuilder = New Text.StringBuilder
      ' The version comes from the executing assembly, i.e. the core library, while the next line
      ' reports the host application.
      Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
      ' Minor is padded to two digits and Build to three, so version 1.2.5 prints as "1.02 (Build
      ' 005)"; Revision is passed but not shown by this format.
      sb.AppendLine(String.Format("Core Engine Version : {0}.{1:D2} (Build {2:D3})", v.Major, v.Minor, v.Build, v.Revision))
      With My.Application.Info
        sb.AppendLine(String.Format("Application Version : {0}.{1:D2} (Build {2:D3})", .Version.Major, .Version.Minor, .Version.Build, .Version.Revision))
      End With
      Return sb.ToString
    End Function

#End Region

    Public Sub Register(ByVal applicationCode As Byte, ByVal licenseKey As String)
      ' The edition changes only when the license built from the key reports the same application
      ' code; otherwise the current edition is kept silently.
      Dim l As New LicenseBase(applicationCode, licenseKey)
      If l.ApplicationCode = applicationCode Then
        _edition = CType(applicationCode, Editions)
      End If
    End Sub

    Public Sub SetServer(ByVal dataSource As String, _
        ByVal integratedSecurity As Boolean, ByVal userId As String, ByVal password As String)
      _csb.ApplicationName = My.Application.Info.Title
      _csb.WorkstationID = "WKS"
      ' Lowercased so the comparisons below are case-insensitive.
      If dataSource IsNot Nothing Then dataSource = dataSource.ToLower
      Select Case _edition
        Case Editions.Personal
          ' Personal edition: any source other than "(local)" or "." is replaced by "(local)"
          ' after telling the user, and a Nothing source is left as it is.
          If dataSource IsNot Nothing AndAlso Not ((dataSource = "(local)") OrElse (dataSource = ".")) Then
            dataSource = "(local)"
            MsgBox("Only the default instance on the local SQL Server" & vbCrLf & _
              "is supported by eyeLog Lite Edition.", MsgBoxStyle.Information)
          End If
        Case Editions.IPKG
          ' For this edition a non-matching or missing source ends the call before _csb is
          ' touched, so the previous server settings and version remain.
          If dataSource Is Nothing OrElse Not dataSource.StartsWith("norbera") Then
            MsgBox("eyeLog ELNOBEX Edition only supports IPBExxxxx servers.", MsgBoxStyle.Information)
            Exit Sub
          End If
      End Select

      RaiseEvent OnNotify(Me, New NotifyEventArgs("Setting server information"))
      With _csb
        .DataSource = dataSource
        .IntegratedSecurity = integratedSecurity
        ' With integrated security the user name and password are blanked so no stale SQL login is
        ' carried in the string.
        .UserID = CStr(IIf(integratedSecurity, "", userId))
        .Password = CStr(IIf(integratedSecurity, "", password))
        ' The version query and the database list both run against master, whatever catalog was
        ' chosen before.
        .InitialCatalog = "master" ' force this one
      End With
      Dim dbc As SqlClient.SqlConnection = Sql.Access.Connection(_csb.ConnectionString)
      Dim cmd As SqlClient.SqlCommand = dbc.CreateCommand

      RaiseEvent OnNotify(Me, New NotifyEventArgs("Retrieving server's version"))
      cmd.CommandText = "EXEC xp_msver ProductVersion"
      Try
        Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
        If rs.Read Then
          ' Only the first character of the version string is tested: a value beginning with "9"
          ' maps to Sql2005, while any version starting with "1" falls to Case Else and throws.
          Select Case rs("Character_Value").ToString.Substring(0, 1)
            Case "8"
              mVersion = SqlVersion.Sql2000
              mUseSchema = False
            Case "9"
              mVersion = SqlVersion.Sql2005
              ' Schemas are on by default on Sql2005 except for the Personal edition, matching the
              ' UseSchema setter's rule.
              mUseSchema = CBool(IIf(_edition = Editions.Personal, False, True))
            Case Else
              Throw New InvalidOperationException(String.Format("The version of the local Data Source [{0}] is not supported by eyeLog.", _csb.DataSource))
          End Select
        Else
          Throw New InvalidOperationException(String.Format("The version of the local Data Source [{0}] could not be found.", _csb.DataSource))
        End If
      Finally
        ' The connection is closed whether detection succeeds or throws; on a throw GetDatabases
        ' is not reached and mDatabases keeps its old rows.
        cmd.Connection = Nothing
        dbc.Close()
      End Try

      GetDatabases()
    End Sub

    Public Function GetDatabases() As DataTable
      ' Side effect: any database chosen earlier is dropped from the connection string until
      ' SetDatabase is called again.
      _csb.InitialCatalog = "master"
      mDatabases.Clear()
      RaiseEvent OnNotify(Me, New NotifyEventArgs("Retrieving databases"))
      ' Lists only databases the current login can access, leaves out the four system databases
      ' and sorts by name; the adapter opens and closes its own connection.
      With New SqlClient.SqlDataAdapter("SELECT Name FROM sysDatabases WHERE HAS_DBACCESS(Name)=1 AND Name NOT IN ('model','master','tempdb','msdb') ORDER BY Name", _csb.ConnectionString)
        .Fill(mDatabases)
      End With
      Return mDatabases
    End Function

    Public Sub SetDatabase(ByVal initialCatalog As String)
      Dim dt As DataTable = New DataTable
      ' Set before the connection is made, so every query below runs inside the chosen database.
      _csb.InitialCatalog = initialCatalog

      Dim dbc As SqlClient.SqlConnection = Sql.Access.Connection(_csb.ConnectionString)

      If mVersion = SqlVersion.Sql2005 Then
        Dim cmd As SqlClient.SqlCommand = dbc.CreateCommand
        cmd.CommandText = String.Format("SELECT ISNULL(SCHEMA_ID('{0}'),0)", PFX_SCHEMA)
        ' SCHEMA_ID yields NULL for a missing schema, which ISNULL turns into 0, so any non-zero
        ' id means the schema exists.
        mSchemaFound = (cmd.ExecuteScalar <> 0)
      End If

      ' get Database-level information
      Dim q As String
      If mVersion = SqlVersion.Sql2005 Then
        ' Looks for the database-level event table: a user table whose name ends with the catalog
        ' name followed by SFX_TRIGGER_DDL. Only the first row in schema/name order is used, and
        ' when none matches Database gets Nothing for its row.
        q = String.Format("SELECT {0} AS tblSchema, name AS tblName, NULL AS tblSchemaHistory, NULL AS tblNameHistory " & _
            "FROM sysObjects O WHERE xtype='U' AND name LIKE '%' + @catalog + '{1}'" & _
            "ORDER BY tblSchema,tblName", _
          IIf(mVersion = SqlVersion.Sql2005, "SCHEMA_NAME(uid)", "USER_NAME(uid)"), _
          SFX_TRIGGER_DDL)
        With New SqlClient.SqlDataAdapter(q, dbc)
          ' The catalog name is passed as a parameter and joined into the LIKE pattern on the
          ' server side.
          .SelectCommand.Parameters.AddWithValue("@catalog", _csb.InitialCatalog)
          .Fill(dt)
          If dt.Rows.Count > 0 Then
            mDatabase = New Database(Me, dt.Rows(0))
          Else
            mDatabase = New Database(Me, Nothing)
          End If
        End With
      Else
        ' mDatabase is set only on Sql2005. Without it the summary and the script skip the
        ' database-level part.
        mDatabase = Nothing
      End If

      ' get table information, in a DataTable of its own: the one above types its NULL history
      ' columns as int.
      dt = New DataTable
      mTables.Clear()
      ' Lists each user table outside PFX_SCHEMA together with its history table, found either as
      ' PFX_SCHEMA + one character + the table's name or as the same name owned by PFX_SCHEMA.
      ' Sql2000 has no schemas, so it uses the owner name (USER_NAME) and Sql2005 uses
      ' SCHEMA_NAME.
      q = String.Format("SELECT {0} AS tblSchema, name AS tblName " & _
          ",(SELECT {2}_NAME(uid) FROM sysObjects WHERE xtype='U' AND ((name LIKE '{1}_' + O.name) OR ({2}_NAME(uid)='{1}' AND name = O.name))) AS tblSchemaHistory " & _
          ",(SELECT name FROM sysObjects WHERE xtype='U' AND ((name LIKE '{1}_' + O.name) OR ({2}_NAME(uid)='{1}' AND name = O.name))) AS tblNameHistory " & _
          "FROM sysObjects O WHERE xtype='U' AND (name NOT LIKE '{1}%') AND ({2}_NAME(uid) NOT LIKE '{1}') " & _
          "ORDER BY tblSchema,tblName", _
        IIf(mVersion = SqlVersion.Sql2005, "SCHEMA_NAME(uid)", "USER_NAME(uid)"), _
        PFX_SCHEMA, IIf(mVersion = SqlVersion.Sql2005, "SCHEMA", "USER"))
      With New SqlClient.SqlDataAdapter(q, dbc)
        .Fill(dt)

        ' The total is the row count before filtering, so the step numbers still reach that total
        ' even when rows are skipped below.
        RaiseEvent OnPreProcess(Me, New ProgressEventArgs(dt.Rows.Count, "Retrieving tables information"))
        Dim i As Integer
        For Each dr As DataRow In dt.Rows
          i += 1
          RaiseEvent OnProcess(Me, New ProgressEventArgs(i, _
              String.Format("Retrieving table structure for table '{0}'", dr("tblName"))))
          ' A second client-side filter drops tables whose own name starts with PFX_SCHEMA, i.e.
          ' log tables kept as prefixed names in ordinary schemas.
          If Not dr("tblName").ToString.StartsWith(PFX_SCHEMA) Then
            Dim t As Table = New Table(Me, dr)
            mTables.Add(t)
          End If
        Next
        RaiseEvent OnPostProcess(Me, New ProgressEventArgs(dt.Rows.Count, "Tables information retrieved"))
      End With

      dbc.Close()
    End Sub

    ''' <summary>
    ''' Only records an attach file and its logical name; nothing is queried and no tables are
    ''' loaded, but the summary and script header switch to their Filename line.
    ''' </summary>
    Public Sub SetDatabase(ByVal filename As String, ByVal logicalName As String)
      _csb.AttachDBFilename = filename
      _csb.InitialCatalog = logicalName
    End Sub

    ''' <summary>
    ''' A Visual Basic event can be raised only by its declaring class, so these wrappers let other
    ''' code in the assembly and subclasses report through Kernel's events.
    ''' </summary>
    Protected Friend Sub TriggerOnNotify(ByVal sender As Object, ByVal e As NotifyEventArgs)
      RaiseEvent OnNotify(sender, e)
    End Sub

    Protected Friend Sub TriggerOnPreProcess(ByVal sender As Object, ByVal e As ProgressEventArgs)
      RaiseEvent OnPreProcess(sender, e)
    End Sub

    Protected Friend Sub TriggerOnProcess(ByVal sender As Object, ByVal e As ProgressEventArgs)
      RaiseEvent OnProcess(sender, e)
    End Sub

    Protected Friend Sub TriggerOnPostProcess(ByVal sender As Object, ByVal e As ProgressEventArgs)
      RaiseEvent OnPostProcess(sender, e)
    End Sub

    Public Function GetSummary() As String
      Dim sb As StringBuilder = New StringBuilder
      ' Every fragment starts with a line break, so the text begins with a blank line and has no
      ' trailing newline.
      sb.AppendFormat("{0}eyeLog will run with the following parameters:", vbCrLf)
      sb.AppendFormat("{0}==============================================", vbCrLf)
      If _csb.AttachDBFilename IsNot Nothing AndAlso _csb.AttachDBFilename.Length > 0 Then
        sb.AppendFormat("{0}- Filename                : {1} on {2} as {3}", vbCrLf, _csb.AttachDBFilename, _csb.DataSource, _csb.InitialCatalog)
      Else
        sb.AppendFormat("{0}- Database                : {1}@{2}", vbCrLf, _csb.InitialCatalog, _csb.DataSource)
      End If
      ' Printed as the enum's integer value, not its name.
      sb.AppendFormat("{0}- Version of MS-SQL Server: {1}", vbCrLf, CInt(mVersion))
      sb.AppendFormat("{0}- Logging Isolation Mode  : {1}", vbCrLf, IIf(mUseSchema, "use schemas", "use prefixes"))
      sb.AppendFormat("{0}", vbCrLf)

      If mDatabase IsNot Nothing Then
        sb.AppendFormat("{0}Database-level logging strategy:", vbCrLf)
        sb.AppendFormat("{0}--------------------------------", vbCrLf)
        ' Shows "Leave (old status)" when nothing changes, otherwise the new status.
        sb.AppendFormat("{0}   - Strategy: {1}", vbCrLf, IIf(mDatabase.OldStatus = mDatabase.NewStatus, String.Format("Leave ({0})", mDatabase.OldStatus), mDatabase.NewStatus))
        ' The event list is shown when the status changes or when database logging stays
        ' Installed.
        If mDatabase.OldStatus <> mDatabase.NewStatus OrElse mDatabase.OldStatus = DatabaseStatuses.Installed Then
          sb.AppendFormat("{0}   - Event table: {1}", vbCrLf, mDatabase.Table)
          sb.AppendFormat("{0}   - Trigger events: ", vbCrLf)
          Dim et As EnumTree = New EnumTree(GetType(DDL_EVENTS))
          ' The Events flag value is expanded into one readable name per DDL_EVENTS entry it
          ' contains, each printed on its own line.
          Dim ls As List(Of String) = et.ParseValue(Me.Database.Events)
          For Each s As String In ls
            sb.AppendFormat("{0}      > {1} ", vbCrLf, s)
          Next
        End If
      End If
      sb.AppendFormat("{0}", vbCrLf)

      sb.AppendFormat("{0}Table-level logging strategy:", vbCrLf)
      sb.AppendFormat("{0}-----------------------------", vbCrLf)
      For Each t As Table In mTables
        sb.AppendFormat("{0}   - [{1}].[{2}]: {3}", vbCrLf, t.Schema, t.Name, t.NewStatus)
      Next

      Return sb.ToString
    End Function

    ''' <summary>
    ''' Splits a line into 73-character chunks, each padded to 73 and framed as " * chunk *", so the
    ''' header block keeps a fixed width.
    ''' </summary>
    Private Shared Sub AddCommentLine(ByVal script As List(Of String), _
      ByVal line As String)
      Dim p As Integer = 73
      ' Example: a 100-character line gives i = 0 (73 chars, no pad) and i = 73 (100 Mod 73 = 27
      ' chars plus 46 spaces). A line of exactly 73 or 146 characters, and an empty line, end with
      ' an all-blank framed row.
      For i As Integer = 0 To line.Length Step p
        script.Add(String.Format(" * {0}{1} *", _
            line.Substring(i, CInt(IIf(p + i > line.Length, line.Length Mod p, p))), _
            Space(CInt(p - IIf(p + i > line.Length, line.Length Mod p, p)))))
      Next
    End Sub

    Public Function GetScript() As String
      Dim sb As StringBuilder = New StringBuilder
      Dim script As List(Of String) = New List(Of String)
      script.Add("/*****************************************************************************")
      AddCommentLine(script, String.Format("{0} {1} Edition", My.Application.Info.Title, _edition))
      AddCommentLine(script, My.Application.Info.Description)
      AddCommentLine(script, New String("-"c, 73))
      AddCommentLine(script, String.Format("- Script date     : {0}", Now))
      If _csb.AttachDBFilename IsNot Nothing AndAlso _csb.AttachDBFilename.Length > 0 Then
        ' These format strings use argument 0 (vbCrLf) nowhere, so no line break is inserted; {1}
        ' onward carry the values.
        AddCommentLine(script, String.Format("- Filename        : {1} on {2} as {3}", vbCrLf, _csb.AttachDBFilename, _csb.DataSource, _csb.InitialCatalog))
      Else
        AddCommentLine(script, String.Format("- Database        : {1}@{2}", vbCrLf, _csb.InitialCatalog, _csb.DataSource))
      End If
      AddCommentLine(script, String.Format("- Server Version  : {1}", vbCrLf, CInt(mVersion)))
      AddCommentLine(script, String.Format("- Isolation Mode  : {1}", vbCrLf, IIf(mUseSchema, "use schemas", "use prefixes")))

      If mDatabase IsNot Nothing Then
        AddCommentLine(script, String.Format("Database-level logging strategy:", vbCrLf))
        AddCommentLine(script, String.Format("--------------------------------", vbCrLf))
        AddCommentLine(script, String.Format("   - Strategy: {1}", vbCrLf, IIf(mDatabase.OldStatus = mDatabase.NewStatus, String.Format("Leave ({0})", mDatabase.OldStatus), mDatabase.NewStatus)))
        If mDatabase.OldStatus <> mDatabase.NewStatus OrElse mDatabase.OldStatus = DatabaseStatuses.Installed Then
          AddCommentLine(script, String.Format("   - Event table: {1}", vbCrLf, mDatabase.Table))
          AddCommentLine(script, String.Format("   - Trigger events: ", vbCrLf))
          Dim et As EnumTree = New EnumTree(GetType(DDL_EVENTS))
          Dim ls As List(Of String) = et.ParseValue(Me.Database.Events)
          For Each s As String In ls
            AddCommentLine(script, String.Format("      > {1} ", vbCrLf, s))
          Next
        End If
      End If

      AddCommentLine(script, String.Format("- Table-level logging strategy:", vbCrLf))
      For Each t As Table In mTables
        AddCommentLine(script, String.Format("   - [{1}].[{2}]: {3}", vbCrLf, t.Schema, t.Name, t.NewStatus))
      Next

      AddCommentLine(script, New String("-"c, 73))
      Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
      AddCommentLine(script, String.Format("Core Engine Version : {0}.{1:D2} (Build {2:D1} rev. {3:D3})", v.Major, v.Minor, v.Build, v.Revision))
      With My.Application.Info
        AddCommentLine(script, String.Format("Application Version : {0}.{1:D2} (Build {2:D1} rev. {3:D3})", .Version.Major, .Version.Minor, .Version.Build, .Version.Revision))
        If _edition And (Editions.Personal Or Editions.Standard Or Editions.Professional) Then
          AddCommentLine(script, String.Format("Author              : {0}", .CompanyName))
          AddCommentLine(script, String.Format("Copyright           : {0}", .Copyright))
        End If
      End With
      script.Add(" *****************************************************************************/")
      ' The script selects the target database itself, since it may be run outside this tool.
      AddScriptItem(script, String.Format("USE {1};", vbCrLf, _csb.InitialCatalog))
      AddScriptItem(script, String.Format("GO{0}", vbCrLf))
      ' The schema must exist before the generated statements that use it.
      If CreatesSchema Then
        AddScriptItem(script, String.Format("CREATE SCHEMA {1};", vbCrLf, PFX_SCHEMA))
        AddScriptItem(script, String.Format("GO{0}", vbCrLf))
      End If
      ' Both GetScript and RunScript fill the list through GenerateScript, so the text shown and
      ' the statements applied come from the same code.
      GenerateScript(script)
      ' The schema is dropped after all table changes.
      If DropsSchema Then
        AddScriptItem(script, String.Format("IF EXISTS (SELECT * FROM sys.schemas WHERE schema_id = SCHEMA_ID('{1}'))", vbCrLf, PFX_SCHEMA))
        AddScriptItem(script, String.Format("DROP SCHEMA {1};", vbCrLf, PFX_SCHEMA))
        AddScriptItem(script, String.Format("GO{0}", vbCrLf))
      End If
      For Each l As String In script
        sb.AppendLine(l)
      Next
      Return sb.ToString
    End Function

    ''' <summary>
    ''' Appends the database-level statements first, when there is a Database, then each table's
    ''' statements in the order SetDatabase loaded them, all into the caller's list.
    ''' </summary>
    Private Sub GenerateScript(ByVal script As List(Of String))
      Dim i As Integer
      RaiseEvent OnPreProcess(Me, New ProgressEventArgs(1, "Scripting database-level logging"))
      ' i is still 0 here, so the database step reports 0 against a total of 1; table steps then
      ' count 1 to Tables.Count.
      RaiseEvent OnProcess(Me, New ProgressEventArgs(i, "Scripting changes on database"))
      If mDatabase IsNot Nothing Then mDatabase.GetScript(script)
      RaiseEvent OnPostProcess(Me, New ProgressEventArgs("Database-level changes scripted"))

      RaiseEvent OnPreProcess(Me, New ProgressEventArgs(mTables.Count, "Scripting table-level logging"))
      For Each t As Table In mTables
        i += 1
        RaiseEvent OnProcess(Me, _
            New ProgressEventArgs(i, String.Format("Scripting changes on table [{0}].[{1}]", t.Schema, t.Name)))
        t.GetScript(script)
      Next
      RaiseEvent OnPostProcess(Me, New ProgressEventArgs("Table-level changes scripted"))
    End Sub

    ''' <summary>
    ''' Builds the same statements as GetScript but without the header, USE and GO lines; the
    ''' connection's catalog selects the database.
    ''' </summary>
    Public Sub RunScript()
      Dim script As List(Of String) = New List(Of String)
      RaiseEvent OnNotify(Me, New NotifyEventArgs("Generating script to be applied"))
      GenerateScript(script)
      RaiseEvent OnPreProcess(Me, New ProgressEventArgs(script.Count, "Applying script"))
      Dim dbc As New SqlClient.SqlConnection(_csb.ConnectionString)
      dbc.Open()
      ' One transaction covers the schema creation, every statement and the schema drop, so a
      ' failure anywhere rolls all of them back.
      Dim tx As SqlClient.SqlTransaction = dbc.BeginTransaction
      Dim cmd As SqlClient.SqlCommand = dbc.CreateCommand
      cmd.Transaction = tx
      Try
        ' Sent as a separate command so CREATE SCHEMA is the first statement of its batch.
        If CreatesSchema Then
          cmd.CommandText = String.Format("{0}CREATE SCHEMA {1};", vbCrLf, PFX_SCHEMA)
          cmd.ExecuteNonQuery()
        End If
        Dim i As Integer
        For Each q As String In script
          i += 1
          RaiseEvent OnProcess(Me, New ProgressEventArgs(i, String.Format("Applying script statement #{0}", i)))
          ' GO is a client-side batch separator, not T-SQL, so entries exactly equal to "GO" are
          ' skipped along with Nothing entries.
          If q IsNot Nothing AndAlso q <> "GO" Then
            cmd.CommandText = q
            cmd.ExecuteNonQuery()
          End If
        Next
        RaiseEvent OnPostProcess(Me, New ProgressEventArgs("Finalizing script"))
        ' Evaluated again at this point against the same statuses, so the decision matches what
        ' GetScript would print.
        If DropsSchema Then
          cmd.CommandText = String.Format("{0}IF EXISTS (SELECT * FROM sys.schemas WHERE schema_id = SCHEMA_ID('{1}')) DROP SCHEMA {1}", _
              vbCrLf, PFX_SCHEMA)
          cmd.ExecuteNonQuery()
        End If
        tx.Commit()
        RaiseEvent OnNotify(Me, New NotifyEventArgs("Script successfully committed"))
      Catch ex As Exception
        ' The error is shown and then swallowed: callers learn of the failure only through the
        ' OnNotify message, since nothing is rethrown.
        MsgBox(ex.ToString, MsgBoxStyle.Critical, "eyeLog")
        RaiseEvent OnNotify(Me, New NotifyEventArgs("Script has not been committed"))
        tx.Rollback()
      Finally
        ' The connection is closed on both the commit and the rollback path.
        dbc.Close()
      End Try
    End Sub

  End Class

End Namespace
