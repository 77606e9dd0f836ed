/*
 * Drives the main dialog after Show has run its load handling, reaching private fields and methods
 * by reflection. The tests cover the title and event tree, the connection page's validation
 * errors, and how checked tree nodes fold into an event mask.
 */
using System.Reflection;
using System.Windows.Forms;
using eyeLog.Core;
using Xunit;

namespace eyeLog.Tests
{
    public class MainDialogTests
    {
        /// <summary>
        /// Reads a private instance field by name; if no such field exists, GetField returns null
        /// and the call throws.
        /// </summary>
        private static T Get<T>(object owner, string field)
        {
            return (T)owner.GetType().GetField(field, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);
        }

        /// <summary>
        /// Node keys are the enum's numeric value as text; Find searches every level and the first
        /// match is used.
        /// </summary>
        private static ThreeStateTreeNode Node(TreeView tree, DDL_EVENTS value)
        {
            return (ThreeStateTreeNode)tree.Nodes.Find(((ulong)value).ToString(), true)[0];
        }

        [Fact]
        public void LoadShowsTitleAndEventsTree()
        {
            using (MainDialog dialog = new MainDialog())
            {
                dialog.Show();
                Assert.Contains(" Personal Edition - Version ", dialog.Text);
                TreeView tree = Get<TreeView>(dialog, "myTV");
                Assert.Equal("DDL_DATABASE_LEVEL_EVENTS", tree.Nodes[0].Text);
                Assert.Equal(DDL_EVENTS.DDL_TABLE_EVENTS.ToString(), Node(tree, DDL_EVENTS.DDL_TABLE_EVENTS).Text);
            }
        }

        [Fact]
        public void ConnectionPageRefusesMissingServerAndDatabase()
        {
            using (MainDialog dialog = new MainDialog())
            {
                dialog.Show();
                CristiPotlog.Controls.Wizard wizard = Get<CristiPotlog.Controls.Wizard>(dialog, "myWizard");
                Button next = (Button)wizard.Controls["buttonNext"];
                // Two Next clicks with no database chosen are expected to leave the wizard on the
                // connection page, with an error set on the database group.
                next.PerformClick();
                next.PerformClick();
                Assert.True(Get<Control>(dialog, "pageConnection").Visible);
                ErrorProvider errors = Get<ErrorProvider>(dialog, "myErrors");
                Assert.Equal("Please select a database", errors.GetError(Get<Control>(dialog, "grpDatabase")));
                TextBox dataSource = Get<TextBox>(dialog, "txtDataSource");
                dataSource.Text = "";
                // The drop-down handler is invoked directly with a null sender and arguments; with
                // the data source emptied, it is expected to set its error on that text box.
                typeof(MainDialog).GetMethod("cbInitialCatalog_DropDown", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(dialog, new object[] { null, null });
                Assert.Equal("Please specify the data source", errors.GetError(dataSource));
            }
        }

        [Fact]
        public void CheckedGroupAndLeafFoldIntoMask()
        {
            using (MainDialog dialog = new MainDialog())
            {
                dialog.Show();
                TreeView tree = Get<TreeView>(dialog, "myTV");
                // Checking the group is expected to check its leaves, so DROP_TABLE follows, and
                // to leave the root indeterminate. The mask must equal the group's bits plus
                // CREATE_VIEW.
                Node(tree, DDL_EVENTS.DDL_TABLE_EVENTS).Checked = true;
                Node(tree, DDL_EVENTS.CREATE_VIEW).Checked = true;
                ThreeStateTreeNode root = (ThreeStateTreeNode)tree.Nodes[0];
                Assert.Equal(CheckBoxState.Indeterminate, root.State);
                Assert.True(Node(tree, DDL_EVENTS.DROP_TABLE).Checked);
                object mask = typeof(MainDialog).GetMethod("GetTreeValue", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(dialog, new object[] { root });
                Assert.Equal((ulong)(DDL_EVENTS.DDL_TABLE_EVENTS | DDL_EVENTS.CREATE_VIEW), (ulong)mask);
            }
        }
    }
}
