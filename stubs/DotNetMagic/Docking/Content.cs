// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Docking): a content (a control with a
// title) that the DockingManager docks at a side of the form. Written for the program's callers;
// not the vendor's code.
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.DotNetMagic.Docking
{
    /// <summary>Where a content is placed.</summary>
    public enum State
    {
        Floating,
        DockTop,
        DockBottom,
        DockLeft,
        DockRight
    }

    public class Content
    {
        private readonly DockingManager _manager;
        private Control _control;
        private string _title = string.Empty;
        private bool _captionBar = true;

        public Content(DockingManager manager)
        {
            _manager = manager;
            DisplaySize = new Size(150, 150);
            ImageIndex = -1;
        }

        public DockingManager DockingManager { get { return _manager; } }

        public Control Control
        {
            get { return _control; }
            set { _control = value; if (ParentWindow != null) ParentWindow.SetControl(value); }
        }

        public string Title
        {
            get { return _title; }
            set { _title = value ?? string.Empty; if (ParentWindow != null) ParentWindow.Invalidate(); }
        }

        public string FullTitle { get; set; }

        /// <summary>Size the content asks for when docked (width at the sides, height at top and bottom).</summary>
        public Size DisplaySize { get; set; }

        public List<Image> ImageList { get; set; }

        public int ImageIndex { get; set; }

        public bool CaptionBar
        {
            get { return _captionBar; }
            set { _captionBar = value; if (ParentWindow != null) ParentWindow.PerformLayout(); }
        }

        /// <summary>Whether the content is shown (docked or waiting behind its auto-hide tab).</summary>
        public bool Visible
        {
            get { return ParentWindow != null && IsShown; }
            set { if (value) _manager.ShowContent(this); else _manager.HideContent(this); }
        }

        public bool IsAutoHidden { get { return AutoHidden; } }

        internal bool IsShown;
        internal bool AutoHidden;
        internal State DockState = State.DockLeft;
        internal Window ParentWindow;

        public Window ParentWindowContent { get { return ParentWindow; } }

        public override string ToString()
        {
            return _title;
        }
    }

    /// <summary>The contents a DockingManager knows, looked up by index or title.</summary>
    public class ContentCollection : IEnumerable
    {
        private readonly List<Content> _list = new List<Content>();
        private readonly DockingManager _manager;

        internal ContentCollection(DockingManager manager)
        {
            _manager = manager;
        }

        public int Count { get { return _list.Count; } }

        public Content this[int index] { get { return _list[index]; } }

        /// <summary>The first content with this title, or null.</summary>
        public Content this[string title]
        {
            get { return _list.Find(c => c.Title == title); }
        }

        public Content Add(Content content)
        {
            if (!_list.Contains(content))
            {
                _list.Add(content);
            }
            return content;
        }

        public Content Add(Control control, string title, List<Image> imageList, int imageIndex)
        {
            Content content = new Content(_manager);
            content.Control = control;
            content.Title = title;
            content.FullTitle = title;
            content.ImageList = imageList;
            content.ImageIndex = imageIndex;
            if (control != null && !control.Size.IsEmpty)
            {
                content.DisplaySize = control.Size;
            }
            return Add(content);
        }

        public void Remove(Content content)
        {
            if (_list.Remove(content))
            {
                _manager.Detach(content);
            }
        }

        public void Clear()
        {
            foreach (Content content in _list.ToArray())
            {
                Remove(content);
            }
        }

        public bool Contains(Content content)
        {
            return _list.Contains(content);
        }

        public IEnumerator GetEnumerator()
        {
            return _list.ToArray().GetEnumerator();
        }
    }
}
