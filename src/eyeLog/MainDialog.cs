/*
 * Runs a setup wizard that connects to a SQL Server instance, picks a database, chooses
 * database-level event logging and per-table logging actions, then either saves the generated
 * script to a file or runs it. MainDialog_Load creates the shared Kernel, builds the event
 * check-box tree from the DDL_EVENTS enum, fills the action list and loads default connection
 * settings. BeforeSwitchPages pushes the choices of the page being left into the engine, and
 * AfterSwitchPages refreshes the page being entered from engine state and, on the last page,
 * produces the output. The engine's notify and progress events feed the status strip and the run
 * log.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Diagnostics;
using System.IO;
using eyeLog.Core;
using System.Text;

namespace eyeLog
{
    public partial class MainDialog : Form
    {
        /// <summary>
        /// Created in MainDialog_Load and used by every handler, so no handler may run before Load;
        /// it holds the server, database, table list and chosen actions between pages.
        /// </summary>
        private Kernel engine;
        /// <summary>
        /// In-memory tree of the DDL_EVENTS enum; BuildTree copies it into myTV once, at load.
        /// </summary>
        private eyeLog.Tools.EnumTree eventsTree;


        public MainDialog()
        {
            InitializeComponent();
        }

        private void MainDialog_Load(object sender, EventArgs e)
        {
            // Its Major, Minor, Build and Revision fill placeholders 1 to 4 of the title format
            // set in the designer.
            Version fullVersion = new Version(Application.ProductVersion);
            engine = new Kernel();
            eventsTree = new Tools.EnumTree(typeof(DDL_EVENTS));
            BuildTree(eventsTree.RootNode, null);
            myTV.ExpandAll();
            try
            {
                // Any exception from registration is discarded so the dialog still opens; Edition
                // is read only after this call, so the action list and title use the edition as it
                // stands then.
                engine.Register(4, global::eyeLog.Properties.Settings.Default.LicenseKey);
            }
            catch { }
            // Subscribed before any engine work starts, so messages and progress from SetDatabase
            // or RunScript reach the status strip and log.
            engine.OnNotify += new Kernel.OnNotifyEventHandler(engine_OnNotify);
            engine.OnPreProcess += new Kernel.OnPreProcessEventHandler(engine_OnPreProcess);
            engine.OnProcess += new Kernel.OnProcessEventHandler(engine_OnProcess);
            engine.OnPostProcess += new Kernel.OnPostProcessEventHandler(engine_OnPostProcess);

            // Values are stored as the int of each TableActions member so btChange_Click can cast
            // cbAction.SelectedValue straight back to the enum.
            DataTable dt = BuildDisplayValueTable();
            dt.Rows.Add("Leave", (int)Constants.TableActions.None);
            dt.Rows.Add("Minimum", (int)Constants.TableActions.InstallMinimum);
            dt.Rows.Add("Standard", (int)Constants.TableActions.InstallStandard);
            // The Complete action is offered in every edition except Standard.
            if (engine.Edition != Constants.Editions.Standard)
                dt.Rows.Add("Complete", (int)Constants.TableActions.InstallComplete);
            dt.Rows.Add("Remove", (int)Constants.TableActions.Remove);

            cbAction.DisplayMember = "DisplayMember";
            cbAction.ValueMember = "ValueMember";
            cbAction.DataSource = dt;

            this.Text = string.Format(this.Text, Application.ProductName, fullVersion.Major, fullVersion.Minor, fullVersion.Build,
                                              fullVersion.Revision, engine.Edition);
            // The wizard's help button is relabelled and opens RegisterDialog through
            // myWizard_Help.
            myWizard.HelpText = "Register";

            txtDataSource.Text = global::eyeLog.Properties.Settings.Default.DefaultDataSource;
            chkSSPI.Checked = global::eyeLog.Properties.Settings.Default.DefaultIntegratedSecurity;
            // The radio pair is set explicitly from the stored flag; user name and password are
            // loaded only when integrated security is off, otherwise they stay empty.
            chkSqlServer.Checked = !chkSSPI.Checked;
            txtUserId.Text = chkSSPI.Checked ? null : global::eyeLog.Properties.Settings.Default.DefaultUserId;
            txtPassword.Text = chkSSPI.Checked ? null : global::eyeLog.Properties.Settings.Default.DefaultPassword;
        }


        #region UI helper methods
        private void MainDialog_HelpButtonClicked(object sender, System.ComponentModel.CancelEventArgs e)
        {
            MessageBox.Show(Kernel.GetVersionInfo(), string.Format("About {0} {1} Edition...",
                Application.ProductName, engine.Edition), MessageBoxButtons.OK, MessageBoxIcon.Information);
            // Cancelling stops the form from entering its own help mode after the About box
            // closes.
            e.Cancel = true;
        }


        /// <summary>
        /// Column names match the DisplayMember and ValueMember strings assigned to cbAction in
        /// Load.
        /// </summary>
        private DataTable BuildDisplayValueTable()
        {
            DataTable dt = new DataTable();
            dt.Columns.Add("DisplayMember", typeof(string));
            dt.Columns.Add("ValueMember", typeof(int));
            return dt;
        }


        private void engine_OnNotify(object sender, NotifyEventArgs e)
        {
            myMessage.Text = e.Message;
            txtStatus.AppendText(string.Format("{0}: {1}\r\n", DateTime.Now, e.Message));
            // Refresh repaints the strip at once instead of waiting for the message loop.
            myStatus.Refresh();
        }


        private void engine_OnPostProcess(object sender, ProgressEventArgs e)
        {
            // Closes a run: the bar is forced full whatever the last OnProcess value was.
            myProgress.Value = myProgress.Maximum;
            myMessage.Text = e.Message;
            myCounter.Text = string.Format("{0}/{1}", myProgress.Value, myProgress.Maximum);
            myStatus.Refresh();
            txtStatus.AppendText(string.Format("{0} - {1}\r\n", DateTime.Now.TimeOfDay, e.Message));
        }


        private void engine_OnProcess(object sender, ProgressEventArgs e)
        {
            // A value above the Maximum set by OnPreProcess leaves the bar where it was; with
            // Maximum 10, a value of 12 keeps the counter at the previous step.
            if (e.Value <= myProgress.Maximum)
                myProgress.Value = e.Value;
            myMessage.Text = e.Message;
            myCounter.Text = string.Format("{0}/{1}", myProgress.Value, myProgress.Maximum);
            myStatus.Refresh();
            txtStatus.AppendText(string.Format("{0} - {1}\r\n", DateTime.Now.TimeOfDay, e.Message));
        }


        private void engine_OnPreProcess(object sender, ProgressEventArgs e)
        {
            // Starts a run: the bar is reset before Maximum takes e.Value, so a Preprocess with 10
            // shows 0/10.
            myProgress.Value = 0;
            myProgress.Maximum = e.Value;
            myMessage.Text = e.Message;
            myCounter.Text = string.Format("{0}/{1}", myProgress.Value, myProgress.Maximum);
            myStatus.Refresh();
            txtStatus.AppendText(string.Format("{0} - {1}\r\n", DateTime.Now.TimeOfDay, e.Message));
        }
        #endregion

        #region Wizard events
        private void myWizard_BeforeSwitchPages(object sender, CristiPotlog.Controls.Wizard.BeforeSwitchPagesEventArgs e)
        {
            // Dispatches on the Name of the page being left, so renaming a page in the designer
            // silently skips its case.
            switch (myWizard.Pages[e.OldIndex].Name)
            {
                case "pageConnection":
                    myErrors.Clear();
                    e.Cancel = cbInitialCatalog.SelectedIndex == -1;
                    if (e.Cancel)
                    {
                        // Without a selected database, moving forward is blocked with an error on
                        // the group; moving back is always let through.
                        if (e.NewIndex >= e.OldIndex)
                            myErrors.SetError(grpDatabase, "Please select a database");
                        else
                            e.Cancel = false;
                    }
                    else
                    {
                        this.Cursor = Cursors.WaitCursor;
                        try
                        {
                            // SetDatabase runs only after a database is picked, and the labels
                            // then show the engine's catalog and server.
                            engine.SetDatabase(cbInitialCatalog.Text);
                            myDatabase.Text = engine.InitialCatalog;
                            myServer.Text = engine.DataSource;
                            // Resetting to null first makes the binding source drop the old list and
                            // re-read columns, so a new database's tables show even if engine.Tables
                            // is the same list instance. The grid lets go meanwhile: under Mono it would
                            // otherwise move its current row through the emptied list and throw.
                            myGrid.DataSource = null;
                            mySource.DataSource = null;
                            mySource.DataSource = engine.Tables;
                            myGrid.DataSource = mySource;
                        }
                        finally
                        {
                            this.Cursor = Cursors.Default;
                        }
                    }
                    // Pages run Welcome, Connection, Database, Tables, Summary, Run; for SQL
                    // Server 2000 going forward skips the database page, and the pageTables case
                    // below mirrors this going back.
                    if (engine.Version == Constants.SqlVersion.Sql2000 && e.NewIndex > e.OldIndex)
                        e.NewIndex = myWizard.Pages.IndexOf(pageTables);
                    break;
                case "pageDatabase":
                    // Stores the checkbox and the event mask summed from the tree root when
                    // leaving in either direction.
                    engine.Database.NewStatus = chkDatabaseTrigger.Checked ? Constants.DatabaseStatuses.Installed : Constants.DatabaseStatuses.None;
                    engine.Database.Events = (DDL_EVENTS)GetTreeValue((ThreeStateTreeNode)myTV.Nodes[0]);
                    break;
                case "pageTables":
                    // Saved whichever way the user leaves, so AfterSwitchPages can restore it on
                    // return.
                    engine.UseSchema = chkUseSchema.Checked;
                    if (engine.Version == Constants.SqlVersion.Sql2000 && e.NewIndex < e.OldIndex)
                        e.NewIndex = myWizard.Pages.IndexOf(pageConnection);
                    break;
            }
        }


        private void myWizard_AfterSwitchPages(object sender, CristiPotlog.Controls.Wizard.AfterSwitchPagesEventArgs e)
        {
            // Dispatches on the Name of the page just entered.
            switch (myWizard.Pages[e.NewIndex].Name)
            {
                case "pageDatabase":
                    chkDatabaseTrigger.Checked = (engine.Database.NewStatus == Constants.DatabaseStatuses.Installed);
                    // Called directly because assigning an unchanged Checked raises no event, yet
                    // myTV.Enabled must match the restored value.
                    chkDatabaseTrigger_CheckedChanged(sender, e);
                    break;
                case "pageTables":
                    // Schemas are turned off and locked for SQL Server 2000 or the Standard
                    // edition; otherwise the engine's stored choice is shown.
                    if (engine.Version == Constants.SqlVersion.Sql2000 || engine.Edition == Constants.Editions.Standard)
                    {
                        chkUseSchema.Enabled = false;
                        chkUseSchema.Checked = false;
                    }
                    else
                    {
                        chkUseSchema.Enabled = true;
                        chkUseSchema.Checked = engine.UseSchema;
                    }
                    lblDatabase.Text = cbInitialCatalog.Text;
                    break;
                case "pageSummary":
                    txtSummary.Text = engine.GetSummary();
                    break;
                case "pageRun":
                    txtStatus.Clear();
                    // Clears the old log and repaints the page before the engine work starts.
                    myWizard.Refresh();
                    if (chkScriptsOnly.Checked)
                    {
                        string script = engine.GetScript();
                        // Backslashes in an instance name are replaced because they cannot appear
                        // in a file name; server, catalog and a timestamp form the suggested name.
                        myDialog.FileName = string.Format("{0}_{1}_{2}.sql", engine.DataSource.Replace("\\", "_"),
                            engine.InitialCatalog, DateTime.Now.ToString("yyyyMMddhhmmss"));
                        if (myDialog.ShowDialog() == DialogResult.OK)
                        {
                            using (Stream fs = myDialog.OpenFile())
                            {
                                // The script is written as UTF-8 bytes to the stream opened by the
                                // save dialog.
                                byte[] buffer = new UTF8Encoding(true).GetBytes(script);
                                fs.Write(buffer, 0, buffer.Length);
                                fs.Flush();
                            }
                            DialogResult result = MessageBox.Show("Would you like to open this file?", Application.ProductName,
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                            if (result == DialogResult.Yes)
                                Process.Start(myDialog.FileName);
                        }
                    }
                    else
                        engine.RunScript();
                    break;
            }
        }


        private void myWizard_Help(object sender, EventArgs e)
        {
            using (RegisterDialog dialog = new RegisterDialog())
                dialog.ShowDialog();
        }

        #endregion
        #region Connection wizard page events
        private void cbInitialCatalog_DropDown(object sender, EventArgs e)
        {
            // The list is rebuilt on every open; DataSource is cleared first because a bound
            // ComboBox does not allow Items.Clear.
            this.Cursor = Cursors.WaitCursor;
            myErrors.Clear();
            cbInitialCatalog.DataSource = null;
            cbInitialCatalog.Items.Clear();
            if (txtDataSource.Text.Length == 0)
                myErrors.SetError(txtDataSource, "Please specify the data source");
            else
            {
                try
                {
                    // The server is set from the current text boxes before listing, so edits made
                    // since the last open take effect; any failure shows a warning and leaves the
                    // list empty.
                    SetLocalServer();
                    cbInitialCatalog.DisplayMember = "Name";
                    cbInitialCatalog.ValueMember = "Name";
                    cbInitialCatalog.DataSource = engine.GetDatabases();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Shared by both radio buttons; credentials are editable only with SQL Server
        /// authentication.
        /// </summary>
        private void chkSSPI_CheckedChanged(object sender, EventArgs e)
        {
            txtUserId.Enabled = chkSqlServer.Checked;
            txtPassword.Enabled = chkSqlServer.Checked;
        }

        private void SetLocalServer()
        {
            engine.SetServer(txtDataSource.Text, chkSSPI.Checked, txtUserId.Text, txtPassword.Text);
            // The box then shows the data source as the engine holds it, which later names the
            // output file.
            txtDataSource.Text = engine.DataSource;
        }
        #endregion

        #region Tables wizard page events
        private void btSelectAll_Click(object sender, EventArgs e)
        {
            // Selected is an unbound column, so ticks live only in the grid cells, not in the
            // Table objects.
            foreach (DataGridViewRow row in myGrid.Rows)
                row.Cells["Selected"].Value = true;
        }

        private void btSelectNone_Click(object sender, EventArgs e)
        {
            foreach (DataGridViewRow row in myGrid.Rows)
                row.Cells["Selected"].Value = false;
        }

        private void btChange_Click(object sender, EventArgs e)
        {
            this.Cursor = Cursors.WaitCursor;
            myErrors.Clear();
            Table table;
            foreach (DataGridViewRow row in myGrid.Rows)
                if (row.Cells["Selected"].Value != null && (bool)row.Cells["Selected"].Value)
                {
                    // The row index is used as the index into engine.Tables, so grid rows must
                    // stay in the list's order.
                    table = engine.Tables[row.Index];
                    table.SetInstallAction((Constants.TableActions)cbAction.SelectedValue);
                    // The tick is cleared so the next Change does not reapply this action to the
                    // row.
                    row.Cells["Selected"].Value = false;
                }
            // Repaints the rows so the new Action values appear.
            myGrid.Refresh();
            this.Cursor = Cursors.Default;
        }

        #endregion
        #region Database-level logging wizard page events
        private void chkDatabaseTrigger_CheckedChanged(object sender, EventArgs e)
        {
            myTV.Enabled = chkDatabaseTrigger.Checked;
        }

        private void BuildTree(Tools.EnumTree.Node memoryNode, ThreeStateTreeNode graphicalParent)
        {
            ThreeStateTreeNode newNode = new ThreeStateTreeNode(memoryNode.Caption);
            // The node keeps the enum value in Tag for GetTreeValue; Name holds its text form.
            newNode.Name = memoryNode.Value.ToString();
            newNode.Tag = memoryNode.Value;
            if (graphicalParent == null)
            {
                // A null parent marks the root call from Load, which replaces any existing tree.
                myTV.Nodes.Clear();
                myTV.Nodes.Add(newNode);
            }
            else
                graphicalParent.Nodes.Add(newNode);
            foreach (Tools.EnumTree.Node childMemoryNode in memoryNode.Children)
                BuildTree(childMemoryNode, newNode);
        }

        /// <summary>
        /// A checked node contributes its whole Tag value, an unchecked one 0, and an indeterminate
        /// one the recursive sum of its children: children 1 and 2 checked with 4 unchecked give 3.
        /// The cast requires each Tag to hold a boxed UInt64.
        /// </summary>
        private UInt64 GetTreeValue(ThreeStateTreeNode rootNode)
        {
            UInt64 val;
            switch (rootNode.State)
            {
                case CheckBoxState.Checked:
                    return (UInt64)rootNode.Tag;
                case CheckBoxState.Unchecked:
                    return 0;
                case CheckBoxState.Indeterminate:
                    val = 0;
                    foreach (ThreeStateTreeNode childNode in rootNode.Nodes)
                        val += GetTreeValue(childNode);
                    return val;
            }
            return 0;
        }
        #endregion
    }
}
