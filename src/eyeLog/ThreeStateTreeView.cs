using System.Windows.Forms;

namespace eyeLog
{
    public enum CheckBoxState { Unchecked, Checked, Indeterminate }

    public class ThreeStateTreeNode : TreeNode
    {
        public ThreeStateTreeNode(string text) : base(text) { }

        public CheckBoxState State { get; internal set; }
    }

    /// <summary>
    /// A check box tree whose checks reach every node below, and whose parents follow their
    /// children: all checked gives Checked, none gives Unchecked, anything else Indeterminate.
    /// </summary>
    public class ThreeStateTreeView : TreeView
    {
        private bool updating;

        protected override void OnAfterCheck(TreeViewEventArgs e)
        {
            base.OnAfterCheck(e);
            ThreeStateTreeNode node = e.Node as ThreeStateTreeNode;
            if (updating || node == null)
                return;
            updating = true;
            SetState(node, node.Checked ? CheckBoxState.Checked : CheckBoxState.Unchecked);
            for (ThreeStateTreeNode parent = node.Parent as ThreeStateTreeNode; parent != null; parent = parent.Parent as ThreeStateTreeNode)
            {
                bool all = true, none = true;
                foreach (ThreeStateTreeNode child in parent.Nodes)
                {
                    all &= child.State == CheckBoxState.Checked;
                    none &= child.State == CheckBoxState.Unchecked;
                }
                parent.State = all ? CheckBoxState.Checked : none ? CheckBoxState.Unchecked : CheckBoxState.Indeterminate;
                parent.Checked = all;
            }
            updating = false;
        }

        private static void SetState(ThreeStateTreeNode node, CheckBoxState state)
        {
            node.State = state;
            node.Checked = state == CheckBoxState.Checked;
            foreach (ThreeStateTreeNode child in node.Nodes)
                SetState(child, state);
        }
    }
}
