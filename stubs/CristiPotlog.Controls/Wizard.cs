// Stand-in for the CristiPotlog.Controls wizard control, a third-party control that no package
// registry serves. Written from eyeLog's own calls (MainDialog.cs, MainDialog.Designer.cs), with
// only the members eyeLog uses: it shows one page at a time above a row of buttons.
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;

namespace CristiPotlog.Controls
{
    public enum WizardPageStyle { Standard, Welcome, Finish }

    public class WizardPage : Panel
    {
        private string title;
        private string description;
        private WizardPageStyle style;

        public WizardPage()
        {
            BackColor = SystemColors.Window;
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
        }

        public string Title { get { return title; } set { title = value; Invalidate(); } }
        public string Description { get { return description; } set { description = value; Invalidate(); } }
        public WizardPageStyle Style { get { return style; } set { style = value; Invalidate(); } }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Wizard wizard = Parent as Wizard;
            int left = 12;
            if (style == WizardPageStyle.Standard)
            {
                // Header band: controls of a standard page start at y = 72.
                e.Graphics.FillRectangle(SystemBrushes.Window, 0, 0, Width, 64);
                if (wizard != null && wizard.HeaderImage != null)
                    e.Graphics.DrawImage(wizard.HeaderImage, Width - 60, 8, 48, 48);
                e.Graphics.DrawLine(SystemPens.ControlDark, 0, 64, Width, 64);
            }
            else
            {
                // Welcome and Finish pages: the image down the left side, controls from x = 172.
                if (wizard != null && wizard.WelcomeImage != null)
                    e.Graphics.DrawImage(wizard.WelcomeImage, 0, 0, 164, Height);
                left = 172;
            }
            using (Font bold = new Font(Font, FontStyle.Bold))
                e.Graphics.DrawString(title, bold, SystemBrushes.WindowText, left, 10);
            e.Graphics.DrawString(description, Font, SystemBrushes.WindowText,
                new RectangleF(left + 12, 30, Width - left - 84, 34));
        }
    }

    public class Wizard : UserControl
    {
        public delegate void BeforeSwitchPagesEventHandler(object sender, BeforeSwitchPagesEventArgs e);
        public delegate void AfterSwitchPagesEventHandler(object sender, AfterSwitchPagesEventArgs e);

        public class AfterSwitchPagesEventArgs : EventArgs
        {
            private int oldIndex;
            protected int newIndex;

            public AfterSwitchPagesEventArgs(int oldIndex, int newIndex)
            {
                this.oldIndex = oldIndex;
                this.newIndex = newIndex;
            }

            public int OldIndex { get { return oldIndex; } }
            public int NewIndex { get { return newIndex; } }
        }

        public class BeforeSwitchPagesEventArgs : AfterSwitchPagesEventArgs
        {
            public BeforeSwitchPagesEventArgs(int oldIndex, int newIndex) : base(oldIndex, newIndex) { }

            public bool Cancel { get; set; }
            public new int NewIndex { get { return newIndex; } set { newIndex = value; } }
        }

        public class PageCollection : Collection<WizardPage>
        {
            private readonly Wizard owner;

            public PageCollection(Wizard owner) { this.owner = owner; }

            public void AddRange(WizardPage[] pages)
            {
                foreach (WizardPage page in pages)
                    Add(page);
                owner.ShowPage(0);
            }
        }

        private const int ButtonRowHeight = 48;
        private readonly PageCollection pages;
        private readonly Button buttonHelp = new Button();
        private readonly Button buttonBack = new Button();
        private readonly Button buttonNext = new Button();
        private readonly Button buttonFinish = new Button();
        private readonly Button buttonCancel = new Button();
        private int selectedIndex = -1;

        public event EventHandler Help;
        public event BeforeSwitchPagesEventHandler BeforeSwitchPages;
        public event AfterSwitchPagesEventHandler AfterSwitchPages;

        public Wizard()
        {
            pages = new PageCollection(this);
            AddButton(buttonHelp, "Help", delegate { if (Help != null) Help(this, EventArgs.Empty); });
            AddButton(buttonBack, "< Back", delegate { SwitchTo(selectedIndex - 1); });
            AddButton(buttonNext, "Next >", delegate { SwitchTo(selectedIndex + 1); });
            AddButton(buttonFinish, "Finish", delegate { FindForm().Close(); });
            AddButton(buttonCancel, "Cancel", delegate { FindForm().Close(); });
        }

        public PageCollection Pages { get { return pages; } }
        public Image HeaderImage { get; set; }
        public Image WelcomeImage { get; set; }
        public bool HelpVisible { get { return buttonHelp.Visible; } set { buttonHelp.Visible = value; } }
        public string HelpText { get { return buttonHelp.Text; } set { buttonHelp.Text = value; } }

        private void AddButton(Button button, string text, EventHandler click)
        {
            button.Name = "button" + text.Trim('<', '>', ' ');
            button.Text = text;
            button.Size = new Size(75, 23);
            button.Click += click;
            Controls.Add(button);
        }

        private void SwitchTo(int index)
        {
            BeforeSwitchPagesEventArgs before = new BeforeSwitchPagesEventArgs(selectedIndex, index);
            if (BeforeSwitchPages != null)
                BeforeSwitchPages(this, before);
            if (before.Cancel)
                return;
            int oldIndex = selectedIndex;
            ShowPage(before.NewIndex);
            if (AfterSwitchPages != null)
                AfterSwitchPages(this, new AfterSwitchPagesEventArgs(oldIndex, selectedIndex));
        }

        private void ShowPage(int index)
        {
            selectedIndex = index;
            for (int i = 0; i < pages.Count; i++)
            {
                pages[i].SetBounds(0, 0, ClientSize.Width, ClientSize.Height - ButtonRowHeight);
                pages[i].Visible = i == index;
            }
            buttonBack.Enabled = index > 0;
            buttonNext.Enabled = index < pages.Count - 1;
            buttonFinish.Enabled = index == pages.Count - 1;
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            int y = ClientSize.Height - 36;
            buttonHelp.Location = new Point(8, y);
            int x = ClientSize.Width;
            foreach (Button button in new[] { buttonCancel, buttonFinish, buttonNext, buttonBack })
            {
                x -= button.Width + 8;
                button.Location = new Point(x, y);
            }
            if (selectedIndex >= 0)
                ShowPage(selectedIndex);
        }
    }
}
