namespace eyeLog
{
    partial class MainDialog
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
       
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainDialog));
            this.myErrors = new System.Windows.Forms.ErrorProvider(this.components);
            this.dataGridViewComboBoxColumn1 = new System.Windows.Forms.DataGridViewComboBoxColumn();
            this.dataGridViewComboBoxColumn2 = new System.Windows.Forms.DataGridViewComboBoxColumn();
            this.dataGridViewComboBoxColumn3 = new System.Windows.Forms.DataGridViewComboBoxColumn();
            this.dataGridViewComboBoxColumn4 = new System.Windows.Forms.DataGridViewComboBoxColumn();
            this.myDialog = new System.Windows.Forms.SaveFileDialog();
            this.myWizard = new CristiPotlog.Controls.Wizard();
            this.pageTables = new CristiPotlog.Controls.WizardPage();
            this.myGrid = new System.Windows.Forms.DataGridView();
            this.Selected = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.Key = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.OldStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.NewStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.mySource = new System.Windows.Forms.BindingSource(this.components);
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.chkUseSchema = new System.Windows.Forms.CheckBox();
            this.chkScriptsOnly = new System.Windows.Forms.CheckBox();
            this.lblDatabase = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label5 = new System.Windows.Forms.Label();
            this.cbAction = new System.Windows.Forms.ComboBox();
            this.btChange = new System.Windows.Forms.Button();
            this.btSelectNone = new System.Windows.Forms.Button();
            this.btSelectAll = new System.Windows.Forms.Button();
            this.pageSummary = new CristiPotlog.Controls.WizardPage();
            this.txtSummary = new System.Windows.Forms.TextBox();
            this.pageDatabase = new CristiPotlog.Controls.WizardPage();
            this.myTV = new global::eyeLog.ThreeStateTreeView();
            this.chkDatabaseTrigger = new System.Windows.Forms.CheckBox();
            this.pageConnection = new CristiPotlog.Controls.WizardPage();
            this.grpDatabase = new System.Windows.Forms.GroupBox();
            this.cbInitialCatalog = new System.Windows.Forms.ComboBox();
            this.label4 = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.chkSSPI = new System.Windows.Forms.RadioButton();
            this.label2 = new System.Windows.Forms.Label();
            this.txtUserId = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.chkSqlServer = new System.Windows.Forms.RadioButton();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.txtDataSource = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.pageWelcome = new CristiPotlog.Controls.WizardPage();
            this.pageRun = new CristiPotlog.Controls.WizardPage();
            this.txtStatus = new System.Windows.Forms.TextBox();
            this.myStatus = new System.Windows.Forms.StatusStrip();
            this.myDatabase = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabel2 = new System.Windows.Forms.ToolStripStatusLabel();
            this.myServer = new System.Windows.Forms.ToolStripStatusLabel();
            this.myMessage = new System.Windows.Forms.ToolStripStatusLabel();
            this.myProgress = new System.Windows.Forms.ToolStripProgressBar();
            this.myCounter = new System.Windows.Forms.ToolStripStatusLabel();
            ((System.ComponentModel.ISupportInitialize)(this.myErrors)).BeginInit();
            this.myWizard.SuspendLayout();
            this.pageTables.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.myGrid)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mySource)).BeginInit();
            this.groupBox3.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.pageSummary.SuspendLayout();
            this.pageDatabase.SuspendLayout();
            this.pageConnection.SuspendLayout();
            this.grpDatabase.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.pageRun.SuspendLayout();
            this.myStatus.SuspendLayout();
            this.SuspendLayout();
            // 
            // myErrors
            // 
            this.myErrors.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink;
            this.myErrors.ContainerControl = this;
            // 
            // dataGridViewComboBoxColumn1
            // 
            this.dataGridViewComboBoxColumn1.DataPropertyName = "SetupAction";
            this.dataGridViewComboBoxColumn1.HeaderText = "SetupAction";
            this.dataGridViewComboBoxColumn1.Name = "dataGridViewComboBoxColumn1";
            // 
            // dataGridViewComboBoxColumn2
            // 
            this.dataGridViewComboBoxColumn2.DataPropertyName = "SetupAction";
            this.dataGridViewComboBoxColumn2.HeaderText = "SetupAction";
            this.dataGridViewComboBoxColumn2.Items.AddRange(new object[] {
            "Install",
            "Repair",
            "Remove"});
            this.dataGridViewComboBoxColumn2.Name = "dataGridViewComboBoxColumn2";
            // 
            // dataGridViewComboBoxColumn3
            // 
            this.dataGridViewComboBoxColumn3.DataPropertyName = "SetupAction";
            this.dataGridViewComboBoxColumn3.HeaderText = "SetupAction";
            this.dataGridViewComboBoxColumn3.Items.AddRange(new object[] {
            "0",
            "1",
            "2",
            "3",
            "4",
            "5",
            "6"});
            this.dataGridViewComboBoxColumn3.Name = "dataGridViewComboBoxColumn3";
            // 
            // dataGridViewComboBoxColumn4
            // 
            this.dataGridViewComboBoxColumn4.DataPropertyName = "SetupAction";
            this.dataGridViewComboBoxColumn4.HeaderText = "SetupAction";
            this.dataGridViewComboBoxColumn4.Name = "dataGridViewComboBoxColumn4";
            // 
            // myDialog
            // 
            this.myDialog.DefaultExt = "sql";
            this.myDialog.FileName = "out.sql";
            this.myDialog.Filter = "Microsoft SQL Server Query File (*.sql)|*.sql|All files (*.*)|*.*";
            this.myDialog.Title = "Save eyeLog script to...";
            // 
            // myWizard
            // 
            this.myWizard.Controls.Add(this.pageWelcome);
            this.myWizard.Controls.Add(this.pageConnection);
            this.myWizard.Controls.Add(this.pageRun);
            this.myWizard.Controls.Add(this.pageSummary);
            this.myWizard.Controls.Add(this.pageTables);
            this.myWizard.Controls.Add(this.pageDatabase);
            this.myWizard.HeaderImage = global::eyeLog.Properties.Resources.Help;
            this.myWizard.HelpVisible = true;
            this.myWizard.Location = new System.Drawing.Point(0, 0);
            this.myWizard.Name = "myWizard";
            this.myWizard.Pages.AddRange(new CristiPotlog.Controls.WizardPage[] {
            this.pageWelcome,
            this.pageConnection,
            this.pageDatabase,
            this.pageTables,
            this.pageSummary,
            this.pageRun});
            this.myWizard.Size = new System.Drawing.Size(634, 430);
            this.myWizard.TabIndex = 0;
            this.myWizard.WelcomeImage = ((System.Drawing.Image)(resources.GetObject("myWizard.WelcomeImage")));
            this.myWizard.Help += new System.EventHandler(this.myWizard_Help);
            this.myWizard.AfterSwitchPages += new CristiPotlog.Controls.Wizard.AfterSwitchPagesEventHandler(this.myWizard_AfterSwitchPages);
            this.myWizard.BeforeSwitchPages += new CristiPotlog.Controls.Wizard.BeforeSwitchPagesEventHandler(this.myWizard_BeforeSwitchPages);
            // 
            // pageTables
            // 
            this.pageTables.Controls.Add(this.myGrid);
            this.pageTables.Controls.Add(this.groupBox3);
            this.pageTables.Controls.Add(this.groupBox1);
            this.pageTables.Description = "For each tables, specify the logging mode to install. You can also repair or remov" +
                "e the current logging mode.";
            this.pageTables.Location = new System.Drawing.Point(0, 0);
            this.pageTables.Name = "pageTables";
            this.pageTables.Size = new System.Drawing.Size(428, 208);
            this.pageTables.TabIndex = 12;
            this.pageTables.Title = "Table-level logging actions";
            // 
            // myGrid
            // 
            this.myGrid.AutoGenerateColumns = false;
            this.myGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.myGrid.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Selected,
            this.Key,
            this.OldStatus,
            this.NewStatus});
            this.myGrid.DataSource = this.mySource;
            this.myGrid.Location = new System.Drawing.Point(12, 115);
            this.myGrid.Name = "myGrid";
            this.myGrid.Size = new System.Drawing.Size(610, 207);
            this.myGrid.TabIndex = 6;
            // 
            // Selected
            // 
            this.Selected.HeaderText = "";
            this.Selected.Name = "Selected";
            this.Selected.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.Selected.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.Selected.Width = 30;
            // 
            // Key
            // 
            this.Key.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.Key.DataPropertyName = "Name";
            this.Key.HeaderText = "Table name";
            this.Key.Name = "Key";
            this.Key.ReadOnly = true;
            // 
            // OldStatus
            // 
            this.OldStatus.DataPropertyName = "OldStatus";
            this.OldStatus.HeaderText = "Currently";
            this.OldStatus.Name = "OldStatus";
            this.OldStatus.ReadOnly = true;
            // 
            // NewStatus
            // 
            this.NewStatus.DataPropertyName = "NewStatus";
            this.NewStatus.HeaderText = "Action";
            this.NewStatus.Name = "NewStatus";
            this.NewStatus.ReadOnly = true;
            // 
            // mySource
            // 
            this.mySource.DataSource = typeof(eyeLog.Core.Table);
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.chkUseSchema);
            this.groupBox3.Controls.Add(this.chkScriptsOnly);
            this.groupBox3.Controls.Add(this.lblDatabase);
            this.groupBox3.Controls.Add(this.label7);
            this.groupBox3.Location = new System.Drawing.Point(12, 72);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(610, 37);
            this.groupBox3.TabIndex = 5;
            this.groupBox3.TabStop = false;
            // 
            // chkUseSchema
            // 
            this.chkUseSchema.AutoSize = true;
            this.chkUseSchema.Location = new System.Drawing.Point(383, 15);
            this.chkUseSchema.Name = "chkUseSchema";
            this.chkUseSchema.Size = new System.Drawing.Size(90, 17);
            this.chkUseSchema.TabIndex = 8;
            this.chkUseSchema.Text = "Use schemas";
            this.chkUseSchema.UseVisualStyleBackColor = true;
            // 
            // chkScriptsOnly
            // 
            this.chkScriptsOnly.AutoSize = true;
            this.chkScriptsOnly.Checked = true;
            this.chkScriptsOnly.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkScriptsOnly.Location = new System.Drawing.Point(479, 15);
            this.chkScriptsOnly.Name = "chkScriptsOnly";
            this.chkScriptsOnly.Size = new System.Drawing.Size(125, 17);
            this.chkScriptsOnly.TabIndex = 7;
            this.chkScriptsOnly.Text = "Generate scripts only";
            this.chkScriptsOnly.UseVisualStyleBackColor = true;
            // 
            // lblDatabase
            // 
            this.lblDatabase.AutoSize = true;
            this.lblDatabase.Location = new System.Drawing.Point(103, 16);
            this.lblDatabase.Name = "lblDatabase";
            this.lblDatabase.Size = new System.Drawing.Size(59, 13);
            this.lblDatabase.TabIndex = 6;
            this.lblDatabase.Text = "[Database]";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(6, 16);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(91, 13);
            this.label7.TabIndex = 5;
            this.label7.Text = "Current database:";
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.cbAction);
            this.groupBox1.Controls.Add(this.btChange);
            this.groupBox1.Controls.Add(this.btSelectNone);
            this.groupBox1.Controls.Add(this.btSelectAll);
            this.groupBox1.Location = new System.Drawing.Point(12, 328);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(610, 51);
            this.groupBox1.TabIndex = 4;
            this.groupBox1.TabStop = false;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(196, 24);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(70, 13);
            this.label5.TabIndex = 4;
            this.label5.Text = "Set action to:";
            // 
            // cbAction
            // 
            this.cbAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbAction.FormattingEnabled = true;
            this.cbAction.Location = new System.Drawing.Point(272, 21);
            this.cbAction.Name = "cbAction";
            this.cbAction.Size = new System.Drawing.Size(80, 21);
            this.cbAction.TabIndex = 3;
            // 
            // btChange
            // 
            this.btChange.Location = new System.Drawing.Point(540, 19);
            this.btChange.Name = "btChange";
            this.btChange.Size = new System.Drawing.Size(64, 23);
            this.btChange.TabIndex = 2;
            this.btChange.Text = "Change";
            this.btChange.UseVisualStyleBackColor = true;
            this.btChange.Click += new System.EventHandler(this.btChange_Click);
            // 
            // btSelectNone
            // 
            this.btSelectNone.Location = new System.Drawing.Point(87, 19);
            this.btSelectNone.Name = "btSelectNone";
            this.btSelectNone.Size = new System.Drawing.Size(75, 23);
            this.btSelectNone.TabIndex = 1;
            this.btSelectNone.Text = "None";
            this.btSelectNone.UseVisualStyleBackColor = true;
            this.btSelectNone.Click += new System.EventHandler(this.btSelectNone_Click);
            // 
            // btSelectAll
            // 
            this.btSelectAll.Location = new System.Drawing.Point(6, 19);
            this.btSelectAll.Name = "btSelectAll";
            this.btSelectAll.Size = new System.Drawing.Size(75, 23);
            this.btSelectAll.TabIndex = 0;
            this.btSelectAll.Text = "All";
            this.btSelectAll.UseVisualStyleBackColor = true;
            this.btSelectAll.Click += new System.EventHandler(this.btSelectAll_Click);
            // 
            // pageSummary
            // 
            this.pageSummary.Controls.Add(this.txtSummary);
            this.pageSummary.Description = "This page summarizes the tasks that will be performed.";
            this.pageSummary.Location = new System.Drawing.Point(0, 0);
            this.pageSummary.Name = "pageSummary";
            this.pageSummary.Size = new System.Drawing.Size(428, 208);
            this.pageSummary.TabIndex = 13;
            this.pageSummary.Title = "Tasks summary";
            // 
            // txtSummary
            // 
            this.txtSummary.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtSummary.Location = new System.Drawing.Point(12, 72);
            this.txtSummary.Multiline = true;
            this.txtSummary.Name = "txtSummary";
            this.txtSummary.ReadOnly = true;
            this.txtSummary.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtSummary.Size = new System.Drawing.Size(610, 307);
            this.txtSummary.TabIndex = 0;
            // 
            // pageDatabase
            // 
            this.pageDatabase.Controls.Add(this.myTV);
            this.pageDatabase.Controls.Add(this.chkDatabaseTrigger);
            this.pageDatabase.Description = "Specify which database events and how they are logged";
            this.pageDatabase.Location = new System.Drawing.Point(0, 0);
            this.pageDatabase.Name = "pageDatabase";
            this.pageDatabase.Size = new System.Drawing.Size(428, 208);
            this.pageDatabase.TabIndex = 15;
            this.pageDatabase.Title = "Database-level logging action";
            // 
            // myTV
            // 
            this.myTV.CheckBoxes = true;
            this.myTV.Location = new System.Drawing.Point(12, 98);
            this.myTV.Name = "myTV";
            this.myTV.Size = new System.Drawing.Size(610, 281);
            this.myTV.TabIndex = 1;
            // 
            // chkDatabaseTrigger
            // 
            this.chkDatabaseTrigger.AutoSize = true;
            this.chkDatabaseTrigger.Location = new System.Drawing.Point(12, 75);
            this.chkDatabaseTrigger.Name = "chkDatabaseTrigger";
            this.chkDatabaseTrigger.Size = new System.Drawing.Size(274, 17);
            this.chkDatabaseTrigger.TabIndex = 0;
            this.chkDatabaseTrigger.Text = "Install database-level logging on the following events";
            this.chkDatabaseTrigger.UseVisualStyleBackColor = true;
            this.chkDatabaseTrigger.CheckedChanged += new System.EventHandler(this.chkDatabaseTrigger_CheckedChanged);
            // 
            // pageConnection
            // 
            this.pageConnection.Controls.Add(this.grpDatabase);
            this.pageConnection.Controls.Add(this.groupBox2);
            this.pageConnection.Controls.Add(this.txtDataSource);
            this.pageConnection.Controls.Add(this.label1);
            this.pageConnection.Description = "Select the database on which you want to install, repair or remove eyeLog";
            this.pageConnection.Location = new System.Drawing.Point(0, 0);
            this.pageConnection.Name = "pageConnection";
            this.pageConnection.Size = new System.Drawing.Size(634, 382);
            this.pageConnection.TabIndex = 11;
            this.pageConnection.Title = "Database location";
            // 
            // grpDatabase
            // 
            this.grpDatabase.Controls.Add(this.cbInitialCatalog);
            this.grpDatabase.Controls.Add(this.label4);
            this.grpDatabase.Location = new System.Drawing.Point(15, 224);
            this.grpDatabase.Name = "grpDatabase";
            this.grpDatabase.Size = new System.Drawing.Size(376, 52);
            this.grpDatabase.TabIndex = 22;
            this.grpDatabase.TabStop = false;
            this.grpDatabase.Text = "Connect to a database";
            // 
            // cbInitialCatalog
            // 
            this.cbInitialCatalog.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbInitialCatalog.FormattingEnabled = true;
            this.cbInitialCatalog.Location = new System.Drawing.Point(176, 19);
            this.cbInitialCatalog.Name = "cbInitialCatalog";
            this.cbInitialCatalog.Size = new System.Drawing.Size(190, 21);
            this.cbInitialCatalog.TabIndex = 18;
            this.cbInitialCatalog.DropDown += new System.EventHandler(this.cbInitialCatalog_DropDown);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(6, 22);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(164, 13);
            this.label4.TabIndex = 19;
            this.label4.Text = "Select or enter a database name:";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.chkSSPI);
            this.groupBox2.Controls.Add(this.label2);
            this.groupBox2.Controls.Add(this.txtUserId);
            this.groupBox2.Controls.Add(this.label3);
            this.groupBox2.Controls.Add(this.chkSqlServer);
            this.groupBox2.Controls.Add(this.txtPassword);
            this.groupBox2.Location = new System.Drawing.Point(15, 98);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(376, 120);
            this.groupBox2.TabIndex = 21;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Log on to the server";
            // 
            // chkSSPI
            // 
            this.chkSSPI.AutoSize = true;
            this.chkSSPI.Checked = true;
            this.chkSSPI.Location = new System.Drawing.Point(12, 19);
            this.chkSSPI.Name = "chkSSPI";
            this.chkSSPI.Size = new System.Drawing.Size(162, 17);
            this.chkSSPI.TabIndex = 12;
            this.chkSSPI.TabStop = true;
            this.chkSSPI.Text = "Use Windows Authentication";
            this.chkSSPI.UseVisualStyleBackColor = true;
            this.chkSSPI.CheckedChanged += new System.EventHandler(this.chkSSPI_CheckedChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(39, 68);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(61, 13);
            this.label2.TabIndex = 14;
            this.label2.Text = "User name:";
            // 
            // txtUserId
            // 
            this.txtUserId.Enabled = false;
            this.txtUserId.Location = new System.Drawing.Point(106, 65);
            this.txtUserId.Name = "txtUserId";
            this.txtUserId.Size = new System.Drawing.Size(260, 20);
            this.txtUserId.TabIndex = 15;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(44, 94);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(56, 13);
            this.label3.TabIndex = 16;
            this.label3.Text = "Password:";
            // 
            // chkSqlServer
            // 
            this.chkSqlServer.AutoSize = true;
            this.chkSqlServer.Location = new System.Drawing.Point(12, 42);
            this.chkSqlServer.Name = "chkSqlServer";
            this.chkSqlServer.Size = new System.Drawing.Size(173, 17);
            this.chkSqlServer.TabIndex = 13;
            this.chkSqlServer.Text = "Use SQL Server Authentication";
            this.chkSqlServer.UseVisualStyleBackColor = true;
            this.chkSqlServer.CheckedChanged += new System.EventHandler(this.chkSSPI_CheckedChanged);
            // 
            // txtPassword
            // 
            this.txtPassword.Enabled = false;
            this.txtPassword.Location = new System.Drawing.Point(106, 91);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.PasswordChar = '*';
            this.txtPassword.Size = new System.Drawing.Size(260, 20);
            this.txtPassword.TabIndex = 17;
            // 
            // txtDataSource
            // 
            this.txtDataSource.Location = new System.Drawing.Point(88, 72);
            this.txtDataSource.Name = "txtDataSource";
            this.txtDataSource.Size = new System.Drawing.Size(303, 20);
            this.txtDataSource.TabIndex = 11;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 75);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(70, 13);
            this.label1.TabIndex = 10;
            this.label1.Text = "Server name:";
            // 
            // pageWelcome
            // 
            this.pageWelcome.Description = "This wizard will guide you through the steps required to install, repair or remov" +
                "e eyeLog.";
            this.pageWelcome.Location = new System.Drawing.Point(0, 0);
            this.pageWelcome.Name = "pageWelcome";
            this.pageWelcome.Size = new System.Drawing.Size(634, 382);
            this.pageWelcome.Style = CristiPotlog.Controls.WizardPageStyle.Welcome;
            this.pageWelcome.TabIndex = 10;
            this.pageWelcome.Title = "Welcome to eyeLog!";
            // 
            // pageRun
            // 
            this.pageRun.Controls.Add(this.txtStatus);
            this.pageRun.Description = "The requested tasks are being executed now.";
            this.pageRun.Location = new System.Drawing.Point(0, 0);
            this.pageRun.Name = "pageRun";
            this.pageRun.Size = new System.Drawing.Size(634, 382);
            this.pageRun.Style = CristiPotlog.Controls.WizardPageStyle.Finish;
            this.pageRun.TabIndex = 14;
            this.pageRun.Title = "Tasks execution";
            // 
            // txtStatus
            // 
            this.txtStatus.Location = new System.Drawing.Point(172, 72);
            this.txtStatus.Multiline = true;
            this.txtStatus.Name = "txtStatus";
            this.txtStatus.ReadOnly = true;
            this.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtStatus.Size = new System.Drawing.Size(450, 307);
            this.txtStatus.TabIndex = 0;
            // 
            // myStatus
            // 
            this.myStatus.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.myDatabase,
            this.toolStripStatusLabel2,
            this.myServer,
            this.myMessage,
            this.myProgress,
            this.myCounter});
            this.myStatus.Location = new System.Drawing.Point(0, 430);
            this.myStatus.Name = "myStatus";
            this.myStatus.Size = new System.Drawing.Size(634, 24);
            this.myStatus.TabIndex = 1;
            this.myStatus.Text = "statusStrip1";
            // 
            // myDatabase
            // 
            this.myDatabase.Name = "myDatabase";
            this.myDatabase.Size = new System.Drawing.Size(62, 19);
            this.myDatabase.Text = "(database)";
            // 
            // toolStripStatusLabel2
            // 
            this.toolStripStatusLabel2.Name = "toolStripStatusLabel2";
            this.toolStripStatusLabel2.Size = new System.Drawing.Size(18, 19);
            this.toolStripStatusLabel2.Text = "@";
            // 
            // myServer
            // 
            this.myServer.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right;
            this.myServer.Name = "myServer";
            this.myServer.Size = new System.Drawing.Size(50, 19);
            this.myServer.Text = "(server)";
            // 
            // myMessage
            // 
            this.myMessage.Name = "myMessage";
            this.myMessage.Size = new System.Drawing.Size(363, 19);
            this.myMessage.Spring = true;
            this.myMessage.Text = "(message)";
            this.myMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // myProgress
            // 
            this.myProgress.Name = "myProgress";
            this.myProgress.Size = new System.Drawing.Size(100, 18);
            // 
            // myCounter
            // 
            this.myCounter.Name = "myCounter";
            this.myCounter.Size = new System.Drawing.Size(24, 19);
            this.myCounter.Text = "0/0";
            // 
            // MainDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(634, 454);
            this.Controls.Add(this.myWizard);
            this.Controls.Add(this.myStatus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.HelpButton = true;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "MainDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "{0} {5} Edition - Version {1}.{2:D2} (Build {3:D1} rev {4:D3})";
            this.Load += new System.EventHandler(this.MainDialog_Load);
            this.HelpButtonClicked += new System.ComponentModel.CancelEventHandler(this.MainDialog_HelpButtonClicked);
            ((System.ComponentModel.ISupportInitialize)(this.myErrors)).EndInit();
            this.myWizard.ResumeLayout(false);
            this.pageTables.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.myGrid)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mySource)).EndInit();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.pageSummary.ResumeLayout(false);
            this.pageSummary.PerformLayout();
            this.pageDatabase.ResumeLayout(false);
            this.pageDatabase.PerformLayout();
            this.pageConnection.ResumeLayout(false);
            this.pageConnection.PerformLayout();
            this.grpDatabase.ResumeLayout(false);
            this.grpDatabase.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.pageRun.ResumeLayout(false);
            this.pageRun.PerformLayout();
            this.myStatus.ResumeLayout(false);
            this.myStatus.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.ErrorProvider myErrors;
        private System.Windows.Forms.DataGridViewComboBoxColumn dataGridViewComboBoxColumn1;
        private System.Windows.Forms.DataGridViewComboBoxColumn dataGridViewComboBoxColumn2;
        private System.Windows.Forms.DataGridViewComboBoxColumn dataGridViewComboBoxColumn3;
        private System.Windows.Forms.DataGridViewComboBoxColumn dataGridViewComboBoxColumn4;
        private System.Windows.Forms.TextBox txtSummary;
        private System.Windows.Forms.TextBox txtStatus;
        private System.Windows.Forms.BindingSource mySource;
        private System.Windows.Forms.GroupBox groupBox3;

        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.ComboBox cbAction;
        private System.Windows.Forms.Button btChange;
        private System.Windows.Forms.Button btSelectNone;
        private System.Windows.Forms.Button btSelectAll;
        private System.Windows.Forms.CheckBox chkScriptsOnly;
        private System.Windows.Forms.Label lblDatabase;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.SaveFileDialog myDialog;
        private System.Windows.Forms.StatusStrip myStatus;
        private System.Windows.Forms.ToolStripStatusLabel myDatabase;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel2;
        private System.Windows.Forms.ToolStripStatusLabel myServer;
        private System.Windows.Forms.ToolStripStatusLabel myMessage;
        private System.Windows.Forms.ToolStripProgressBar myProgress;
        private System.Windows.Forms.ToolStripStatusLabel myCounter;
        private System.Windows.Forms.DataGridView myGrid;
        private System.Windows.Forms.DataGridViewCheckBoxColumn Selected;
        private System.Windows.Forms.DataGridViewTextBoxColumn Key;
        private System.Windows.Forms.DataGridViewTextBoxColumn OldStatus;
        private System.Windows.Forms.DataGridViewTextBoxColumn NewStatus;
        private System.Windows.Forms.CheckBox chkDatabaseTrigger;
        private CristiPotlog.Controls.WizardPage pageConnection;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox txtUserId;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtDataSource;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox cbInitialCatalog;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.RadioButton chkSqlServer;
        private System.Windows.Forms.RadioButton chkSSPI;
        private CristiPotlog.Controls.WizardPage pageRun;
        private CristiPotlog.Controls.WizardPage pageTables;
        private CristiPotlog.Controls.WizardPage pageSummary;
        private CristiPotlog.Controls.WizardPage pageDatabase;
        private global::eyeLog.ThreeStateTreeView myTV;
        private CristiPotlog.Controls.WizardPage pageWelcome;
        private CristiPotlog.Controls.Wizard myWizard;
        private System.Windows.Forms.CheckBox chkUseSchema;
        private System.Windows.Forms.GroupBox grpDatabase;
    }
}
