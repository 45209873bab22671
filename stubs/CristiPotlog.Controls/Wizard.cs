// Stand-in for the CristiPotlog.Controls wizard control (not served by any registry), written from
// its callers 007 CheckDatabase, 032 LocalFsToAzureBlobs and 035 MyToMS: a wizard that shows one of
// its pages at a time above a Back / Next (Finish on the last page) / Cancel / Help button bar, raises
// BeforeSwitchPages (which may cancel the switch or choose another page) and AfterSwitchPages, and
// closes its form on Finish (DialogResult.OK) or Cancel (DialogResult.Cancel).

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace CristiPotlog.Controls
{
    public class Wizard : UserControl
    {
        const int ButtonBarHeight = 48;

        readonly Panel buttonBar = new Panel();
        readonly Button btnBack = new Button();
        readonly Button btnNext = new Button();
        readonly Button btnCancel = new Button();
        readonly Button btnHelp = new Button();
        readonly WizardPagesCollection pages;
        int selectedIndex = -1;

        public delegate void BeforeSwitchPagesEventHandler(object sender, BeforeSwitchPagesEventArgs e);
        public delegate void AfterSwitchPagesEventHandler(object sender, AfterSwitchPagesEventArgs e);

        public event BeforeSwitchPagesEventHandler BeforeSwitchPages;
        public event AfterSwitchPagesEventHandler AfterSwitchPages;
        public event EventHandler Help;

        public class AfterSwitchPagesEventArgs : EventArgs
        {
            public AfterSwitchPagesEventArgs(int oldIndex, int newIndex)
            {
                OldIndex = oldIndex;
                NewIndex = newIndex;
            }

            public int OldIndex { get; }
            public int NewIndex { get; protected set; }
        }

        public class BeforeSwitchPagesEventArgs : AfterSwitchPagesEventArgs
        {
            public BeforeSwitchPagesEventArgs(int oldIndex, int newIndex) : base(oldIndex, newIndex) { }

            public bool Cancel { get; set; }
            public new int NewIndex { get { return base.NewIndex; } set { base.NewIndex = value; } }
        }

        public Wizard()
        {
            pages = new WizardPagesCollection(this);
            btnBack.Text = "< &Back";
            btnNext.Text = "&Next >";
            btnCancel.Text = "Cancel";
            btnHelp.Text = "&Help";
            btnHelp.Visible = false;
            foreach (Button b in new[] { btnHelp, btnBack, btnNext, btnCancel })
            {
                b.Size = new Size(75, 23);
                buttonBar.Controls.Add(b);
            }
            btnBack.Click += (s, e) => Back();
            btnNext.Click += (s, e) => Next();
            btnCancel.Click += (s, e) => CloseForm(DialogResult.Cancel);
            btnHelp.Click += (s, e) => Help?.Invoke(this, EventArgs.Empty);
            buttonBar.Dock = DockStyle.Bottom;
            buttonBar.Height = ButtonBarHeight;
            buttonBar.Paint += (s, e) => e.Graphics.DrawLine(SystemPens.ControlDark, 0, 0, buttonBar.Width, 0);
            Controls.Add(buttonBar);
            Dock = DockStyle.Fill;
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public WizardPagesCollection Pages => pages;

        public Image HeaderImage { get; set; }

        public bool BackEnabled { get { return btnBack.Enabled; } set { btnBack.Enabled = value; } }
        public bool NextEnabled { get { return btnNext.Enabled; } set { btnNext.Enabled = value; } }
        public bool CancelEnabled { get { return btnCancel.Enabled; } set { btnCancel.Enabled = value; } }
        public bool HelpVisible { get { return btnHelp.Visible; } set { btnHelp.Visible = value; } }

        public int SelectedIndex => selectedIndex;
        public WizardPage SelectedPage => selectedIndex >= 0 ? pages[selectedIndex] : null;

        /// <summary>Goes to the next page, or closes the form with OK from the last page.</summary>
        public void Next()
        {
            if (selectedIndex >= pages.Count - 1)
                CloseForm(DialogResult.OK);
            else
                SwitchTo(selectedIndex + 1);
        }

        public void Back()
        {
            if (selectedIndex > 0)
                SwitchTo(selectedIndex - 1);
        }

        void SwitchTo(int newIndex)
        {
            var before = new BeforeSwitchPagesEventArgs(selectedIndex, newIndex);
            BeforeSwitchPages?.Invoke(this, before);
            if (before.Cancel || before.NewIndex < 0 || before.NewIndex >= pages.Count)
                return;
            int oldIndex = selectedIndex;
            Show(before.NewIndex);
            AfterSwitchPages?.Invoke(this, new AfterSwitchPagesEventArgs(oldIndex, selectedIndex));
        }

        void Show(int index)
        {
            selectedIndex = index;
            for (int i = 0; i < pages.Count; i++)
                pages[i].Visible = i == index;
            BackEnabled = index > 0;
            NextEnabled = true;
            btnNext.Text = index == pages.Count - 1 ? "&Finish" : "&Next >";
            LayoutPages();
            pages[index].Invalidate();
        }

        void CloseForm(DialogResult result)
        {
            Form form = FindForm();
            if (form == null)
                return;
            form.DialogResult = result;
            form.Close();
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (selectedIndex < 0 && pages.Count > 0)
                Show(0);
        }

        // Runs after docking and after the form's auto-scaling, so the pages and buttons are placed
        // in the wizard's final size.
        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            LayoutPages();
            LayoutButtons();
        }

        void LayoutPages()
        {
            foreach (WizardPage page in pages)
                page.Bounds = new Rectangle(0, 0, ClientSize.Width, Math.Max(0, ClientSize.Height - buttonBar.Height));
        }

        void LayoutButtons()
        {
            int x = buttonBar.Width - 12;
            foreach (Button b in new[] { btnCancel, btnNext, btnBack })
            {
                x -= b.Width + (b == btnBack ? 0 : 8);
                b.Location = new Point(x, (buttonBar.Height - b.Height) / 2);
            }
            btnHelp.Location = new Point(12, (buttonBar.Height - btnHelp.Height) / 2);
        }

        internal void PageAdded(WizardPage page)
        {
            if (!Controls.Contains(page))
                Controls.Add(page);
            page.Visible = pages.IndexOf(page) == selectedIndex;
        }
    }

    /// <summary>The wizard's pages, in the order they are shown.</summary>
    public class WizardPagesCollection : IEnumerable<WizardPage>
    {
        readonly List<WizardPage> list = new List<WizardPage>();
        readonly Wizard owner;

        internal WizardPagesCollection(Wizard owner)
        {
            this.owner = owner;
        }

        public WizardPage this[int index] => list[index];
        public int Count => list.Count;
        public int IndexOf(WizardPage page) => list.IndexOf(page);

        public void Add(WizardPage page)
        {
            list.Add(page);
            owner.PageAdded(page);
        }

        public void AddRange(WizardPage[] pages)
        {
            foreach (WizardPage page in pages)
                Add(page);
        }

        public IEnumerator<WizardPage> GetEnumerator() => list.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => list.GetEnumerator();
    }
}
