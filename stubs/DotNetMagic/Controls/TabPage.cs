// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Controls.TabPage): one page of the
// TabControl, a panel that may host a single control (a form is embedded as a child window).
// Written for the program's callers; not the vendor's code.
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.DotNetMagic.Controls
{
    [ToolboxItem(false)]
    public class TabPage : Panel
    {
        private string _title = string.Empty;
        private bool _selected;
        private Control _control;
        private Color _inactiveBackColor = Color.Empty;
        private Color _inactiveTextBackColor = Color.Empty;
        private Color _inactiveTextColor = Color.Empty;
        private Color _selectBackColor = Color.Empty;
        private Color _selectTextBackColor = Color.Empty;
        private Color _selectTextColor = Color.Empty;

        public TabPage()
        {
            ImageIndex = -1;
        }

        public TabPage(string title) : this()
        {
            Title = title;
        }

        public TabPage(string title, Control control) : this(title)
        {
            Control = control;
        }

        /// <summary>The program's own page form: the flag marks the permanent desk page.</summary>
        public TabPage(string title, Control control, bool isDeskPage) : this(title, control)
        {
            ISDeskPage = isDeskPage;
        }

        /// <summary>Text shown on the page's tab.</summary>
        public string Title
        {
            get { return _title; }
            set { _title = value ?? string.Empty; Text = _title; Repaint(); }
        }

        public string ToolTip { get; set; }

        public int ImageIndex { get; set; }

        /// <summary>Images for the tab; ImageIndex picks one.</summary>
        public List<Image> ImageList { get; set; }

        /// <summary>The permanent desk page: its tab shows no close button.</summary>
        public bool ISDeskPage { get; set; }

        /// <summary>Whether the tab lights up while the mouse is over it.</summary>
        public bool MOUSEMove { get; set; }

        public Color InactiveBackColor { get { return _inactiveBackColor; } set { _inactiveBackColor = value; Repaint(); } }
        public Color InactiveTextBackColor { get { return _inactiveTextBackColor; } set { _inactiveTextBackColor = value; Repaint(); } }
        public Color InactiveTextColor { get { return _inactiveTextColor; } set { _inactiveTextColor = value; Repaint(); } }
        public Color SelectBackColor { get { return _selectBackColor; } set { _selectBackColor = value; Repaint(); } }
        public Color SelectTextBackColor { get { return _selectTextBackColor; } set { _selectTextBackColor = value; Repaint(); } }
        public Color SelectTextColor { get { return _selectTextColor; } set { _selectTextColor = value; Repaint(); } }

        /// <summary>
        /// True while this is the owner's selected page; setting it true selects the page (or, before
        /// the page is added, makes it the one selected when added).
        /// </summary>
        public bool Selected
        {
            get { return _selected; }
            set
            {
                TabControl owner = Parent as TabControl;
                if (value && owner != null)
                {
                    owner.SelectedTab = this;
                }
                else if (owner == null)
                {
                    _selected = value;
                }
            }
        }

        internal void SetSelected(bool value)
        {
            _selected = value;
        }

        /// <summary>The control shown on the page, filling it; a form becomes a child window.</summary>
        public Control Control
        {
            get { return _control; }
            set
            {
                if (_control == value)
                {
                    return;
                }
                if (_control != null && Controls.Contains(_control))
                {
                    Controls.Remove(_control);
                }
                _control = value;
                if (_control == null)
                {
                    return;
                }
                Form form = _control as Form;
                if (form != null)
                {
                    form.TopLevel = false;
                    form.FormBorderStyle = FormBorderStyle.None;
                }
                _control.Dock = DockStyle.Fill;
                Controls.Add(_control);
                if (form != null)
                {
                    form.Visible = true;
                }
            }
        }

        internal Image TabImage
        {
            get
            {
                if (ImageList == null || ImageIndex < 0 || ImageIndex >= ImageList.Count)
                {
                    return null;
                }
                return ImageList[ImageIndex];
            }
        }

        private void Repaint()
        {
            if (Parent != null)
            {
                Parent.Invalidate();
            }
        }
    }
}
