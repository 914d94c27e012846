// Stands in for the Gui.Wizard control library (Wizard, WizardPage, Header, InfoContainer,
// PageEventArgs), with the members 003_PSImport uses: pages switched by the wizard's own
// Back/Next/Finish/Cancel buttons; a CloseFromNext handler keeps the page by setting e.Page.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Gui.Wizard
{
    public class PageEventArgs : EventArgs
    {
        public PageEventArgs(WizardPage page) { Page = page; }
        /// <summary>The page the wizard goes to; set it to the current page to stay.</summary>
        public WizardPage Page { get; set; }
    }

    public delegate void PageEventHandler(object sender, PageEventArgs e);

    public class WizardPage : Panel
    {
        public bool IsFinishPage { get; set; }
        public event PageEventHandler CloseFromNext;

        internal void OnCloseFromNext(PageEventArgs e)
        {
            if (CloseFromNext != null) CloseFromNext(this, e);
        }
    }

    public class PageCollection : List<WizardPage>
    {
        private readonly Wizard owner;
        internal PageCollection(Wizard owner) { this.owner = owner; }
        public new void AddRange(IEnumerable<WizardPage> pages)
        {
            base.AddRange(pages);
            owner.ActivatePage(0);
        }
    }

    public class Wizard : UserControl
    {
        private readonly Panel buttons = new Panel();
        private readonly Button btnBack = new Button(), btnNext = new Button(), btnCancel = new Button();
        private int current = -1;

        public Wizard()
        {
            Pages = new PageCollection(this);
            buttons.Dock = DockStyle.Bottom;
            buttons.Height = 48;
            buttons.BackColor = SystemColors.Control;
            Setup(btnBack, "btnBack", "< &Back", (s, e) => Back());
            Setup(btnNext, "btnNext", "&Next >", (s, e) => Next());
            Setup(btnCancel, "btnCancel", "Cancel", (s, e) => CloseForm(DialogResult.Cancel));
            // Back and Next side by side, Cancel apart, all kept at the right edge.
            buttons.Layout += (s, e) =>
            {
                int x = buttons.Width - 16 - btnCancel.Width, y = (buttons.Height - btnNext.Height) / 2;
                btnCancel.Location = new Point(x, y);
                btnNext.Location = new Point(x - 16 - btnNext.Width, y);
                btnBack.Location = new Point(btnNext.Left - btnBack.Width, y);
            };
            Controls.Add(buttons);
        }

        private void Setup(Button b, string name, string text, EventHandler click)
        {
            b.Name = name;
            b.Text = text;
            b.Size = new Size(75, 23);
            b.Click += click;
            buttons.Controls.Add(b);
        }

        public PageCollection Pages { get; private set; }

        private WizardPage Page { get { return current >= 0 ? Pages[current] : null; } }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            // The button bar is docked first, so a Fill page takes only the room above it.
            buttons.SendToBack();
            if (e.Control is WizardPage && e.Control != Page) e.Control.Visible = false;
        }

        internal void ActivatePage(int index)
        {
            if (index < 0 || index >= Pages.Count) return;
            current = index;
            WizardPage page = Pages[index];
            foreach (WizardPage p in Pages) if (p != page) p.Visible = false;
            if (page.Parent != this) Controls.Add(page);
            page.Visible = true;
            page.BringToFront();
            btnBack.Enabled = index > 0 && !page.IsFinishPage;
            btnNext.Text = page.IsFinishPage ? "&Finish" : "&Next >";
            btnCancel.Enabled = !page.IsFinishPage;
        }

        private void Next()
        {
            WizardPage page = Page;
            if (page == null) return;
            if (page.IsFinishPage)
            {
                CloseForm(DialogResult.OK);
                return;
            }
            PageEventArgs e = new PageEventArgs(current + 1 < Pages.Count ? Pages[current + 1] : page);
            page.OnCloseFromNext(e);
            if (e.Page != null && e.Page != page) ActivatePage(Pages.IndexOf(e.Page));
        }

        /// <summary>
        /// Going back raises no page event in this stub and always steps to the previous page,
        /// unlike Gui.Wizard, whose pages have a CloseFromBack event that can pick another page.
        /// </summary>
        private void Back()
        {
            if (current > 0) ActivatePage(current - 1);
        }

        private void CloseForm(DialogResult result)
        {
            Form f = FindForm();
            if (f == null) return;
            f.DialogResult = result;
            f.Close();
        }
    }

    /// <summary>Title bar of an inner page: title, description and image on the right.</summary>
    public class Header : UserControl
    {
        private string title = "", description = "";
        private Image image;

        public Header()
        {
            Dock = DockStyle.Top;
            Height = 64;
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
        }

        public string Title { get { return title; } set { title = value ?? ""; Invalidate(); } }
        public string Description { get { return description; } set { description = value ?? ""; Invalidate(); } }
        public Image Image { get { return image; } set { image = value; Invalidate(); } }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            int right = Width - 8;
            if (image != null)
            {
                right -= image.Width;
                e.Graphics.DrawImage(image, right, (Height - image.Height) / 2);
            }
            using (Font bold = new Font(Font, FontStyle.Bold))
                e.Graphics.DrawString(title, bold, SystemBrushes.ControlText, 8, 8);
            e.Graphics.DrawString(description, Font, SystemBrushes.ControlText,
                new RectangleF(24, 26, Math.Max(1, right - 32), Height - 28));
            e.Graphics.DrawLine(SystemPens.ControlDark, 0, Height - 2, Width, Height - 2);
            e.Graphics.DrawLine(SystemPens.ControlLightLight, 0, Height - 1, Width, Height - 1);
        }
    }

    /// <summary>Body of a welcome or finish page: image strip on the left, large title at the top.</summary>
    public class InfoContainer : UserControl
    {
        private string pageTitle = "";
        private Image image;

        public InfoContainer()
        {
            Dock = DockStyle.Fill;
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
        }

        public string PageTitle { get { return pageTitle; } set { pageTitle = value ?? ""; Invalidate(); } }
        public Image Image { get { return image; } set { image = value; Invalidate(); } }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Rectangle strip = new Rectangle(0, 0, 164, Height);
            if (image != null) e.Graphics.DrawImage(image, strip);
            else e.Graphics.FillRectangle(SystemBrushes.ActiveCaption, strip);
            using (Font big = new Font("Tahoma", 12f, FontStyle.Bold))
                e.Graphics.DrawString(pageTitle, big, SystemBrushes.ControlText, 172, 8);
        }
    }
}
