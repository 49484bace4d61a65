// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Docking.DockingManager): docks
// contents in zones at the sides of a form, between its outer control and its inner (filling)
// control, with resize bars, auto-hide tabs and a layout file. Written for the program's callers;
// not the vendor's code.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using System.Xml;
using Crownwood.DotNetMagic.Common;
using Crownwood.DotNetMagic.Forms;

namespace Crownwood.DotNetMagic.Docking
{
    public class DockingManager
    {
        private readonly ContainerControl _host;
        private readonly ContentCollection _contents;
        private readonly List<Zone> _zones = new List<Zone>();
        private readonly Dictionary<State, AutoHideStrip> _strips = new Dictionary<State, AutoHideStrip>();
        private Color _resizeBarColor = Color.Empty;
        private int _resizeBarVector = 4;
        private Color _backColor;

        public DockingManager(ContainerControl host, VisualStyle style)
        {
            _host = host;
            Style = style;
            _contents = new ContentCollection(this);
            CaptionFont = SystemFonts.DefaultFont;
            InactiveTextColor = SystemColors.ControlText;
            BackColor = StylePalette.HeaderBack(style);
            ActiveColor = Color.Empty;
        }

        public ContainerControl Container { get { return _host; } }
        public ContentCollection Contents { get { return _contents; } }
        public VisualStyle Style { get; set; }

        /// <summary>The control that fills what the zones leave; zones go outside it.</summary>
        public Control InnerControl { get; set; }

        /// <summary>The docked control the zones stay inside of.</summary>
        public Control OuterControl { get; set; }

        public Font CaptionFont { get; set; }
        public Color InactiveTextColor { get; set; }
        public Color ActiveColor { get; set; }
        /// <summary>Colour of the zones, the auto-hide strips and the inactive captions.</summary>
        public Color BackColor
        {
            get { return _backColor; }
            set
            {
                _backColor = value;
                foreach (Zone zone in _zones) zone.BackColor = value;
                foreach (AutoHideStrip strip in _strips.Values) strip.Invalidate();
            }
        }

        public bool PlainTabBorder { get; set; }

        public Color ResizeBarColor
        {
            get { return _resizeBarColor; }
            set { _resizeBarColor = value; foreach (Zone z in _zones) ApplySplitterLook(z.Splitter); }
        }

        public int ResizeBarVector
        {
            get { return _resizeBarVector; }
            set { _resizeBarVector = Math.Max(1, value); foreach (Zone z in _zones) ApplySplitterLook(z.Splitter); }
        }

        /// <summary>Docks the content in a new zone at the given side and returns its window.</summary>
        public Window AddContentWithState(Content content, State state)
        {
            _contents.Add(content);
            Detach(content);
            // A Floating state is docked at the left in this stub, whereas DotNetMagic shows
            // floating content in a separate floating form.
            Zone zone = CreateZone(state == State.Floating ? State.DockLeft : state, content.DisplaySize);
            Window window = new Window(this, content);
            content.IsShown = true;
            content.DockState = zone.State;
            zone.Insert(0, window);
            return window;
        }

        /// <summary>Puts the content into an existing zone at the given position and returns its window.</summary>
        public Window AddContentToZone(Content content, Zone zone, int index)
        {
            _contents.Add(content);
            Detach(content);
            Window window = new Window(this, content);
            content.IsShown = true;
            content.DockState = zone.State;
            zone.Insert(index, window);
            zone.Visible = true;
            return window;
        }

        public void ShowContent(Content content)
        {
            if (content.ParentWindow == null)
            {
                AddContentWithState(content, content.DockState);
                return;
            }
            content.IsShown = true;
            Refresh(content);
        }

        public void HideContent(Content content)
        {
            if (content == null || content.ParentWindow == null)
            {
                return;
            }
            content.IsShown = false;
            Refresh(content);
        }

        /// <summary>Switches the content between docked and hidden behind a tab at the form's side.</summary>
        public void ToggleContentAutoHide(Content content)
        {
            if (content == null || content.ParentWindow == null)
            {
                return;
            }
            content.AutoHidden = !content.AutoHidden;
            Refresh(content);
        }

        /// <summary>Writes each content's title, side, size and state to an XML file.</summary>
        public void SaveConfigToFile(string fileName)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("DockingConfig");
            doc.AppendChild(root);
            foreach (Content content in _contents)
            {
                XmlElement node = doc.CreateElement("Content");
                node.SetAttribute("Title", content.Title);
                node.SetAttribute("State", content.DockState.ToString());
                node.SetAttribute("Visible", content.Visible.ToString());
                node.SetAttribute("AutoHidden", content.AutoHidden.ToString());
                Zone zone = content.ParentWindow == null ? null : content.ParentWindow.Zone;
                Size size = zone == null ? content.DisplaySize : (zone.Horizontal ? new Size(content.DisplaySize.Width, zone.Height) : new Size(zone.Width, content.DisplaySize.Height));
                node.SetAttribute("Width", size.Width.ToString(CultureInfo.InvariantCulture));
                node.SetAttribute("Height", size.Height.ToString(CultureInfo.InvariantCulture));
                root.AppendChild(node);
            }
            doc.Save(fileName);
        }

        /// <summary>Applies a file written by SaveConfigToFile to the contents with the same titles.</summary>
        public void LoadConfigFromFile(string fileName)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(fileName);
            foreach (XmlElement node in doc.DocumentElement.SelectNodes("Content"))
            {
                Content content = _contents[node.GetAttribute("Title")];
                if (content == null)
                {
                    continue;
                }
                content.DisplaySize = new Size(int.Parse(node.GetAttribute("Width"), CultureInfo.InvariantCulture), int.Parse(node.GetAttribute("Height"), CultureInfo.InvariantCulture));
                State state = (State)Enum.Parse(typeof(State), node.GetAttribute("State"));
                if (content.ParentWindow == null || content.ParentWindow.State != state)
                {
                    AddContentWithState(content, state);
                }
                else
                {
                    SizeZone(content.ParentWindow.Zone, content.DisplaySize);
                }
                content.AutoHidden = bool.Parse(node.GetAttribute("AutoHidden"));
                content.IsShown = bool.Parse(node.GetAttribute("Visible"));
                Refresh(content);
            }
        }

        internal void MoveWindow(Window window, State state)
        {
            Content content = window.Content;
            Zone old = window.Zone;
            if (old != null)
            {
                old.Remove(window);
                RemoveZoneIfEmpty(old);
            }
            content.DockState = state;
            Zone zone = CreateZone(state, content.DisplaySize);
            zone.Insert(0, window);
            Refresh(content);
        }

        /// <summary>Takes the content's window out of its zone (and the zone out of the form when empty).</summary>
        internal void Detach(Content content)
        {
            Window window = content.ParentWindow;
            if (window == null)
            {
                return;
            }
            foreach (AutoHideStrip strip in _strips.Values)
            {
                strip.RemoveContent(content);
                strip.Visible = strip.Count > 0;
            }
            Zone zone = window.Zone;
            if (zone != null)
            {
                zone.Remove(window);
                RemoveZoneIfEmpty(zone);
            }
            if (window.Parent != null)
            {
                window.Parent.Controls.Remove(window);
            }
            window.Controls.Clear();
            content.ParentWindow = null;
            content.IsShown = false;
            content.AutoHidden = false;
        }

        private void Refresh(Content content)
        {
            Window window = content.ParentWindow;
            Zone zone = window.Zone;
            AutoHideStrip strip = Strip(content.DockState);
            if (content.AutoHidden && content.IsShown)
            {
                strip.AddContent(content);
            }
            else
            {
                strip.RemoveContent(content);
                if (zone != null && window.Parent != zone)
                {
                    zone.Controls.Add(window);
                }
            }
            if (zone != null)
            {
                zone.Visible = zone.HasShownWindows;
                zone.PerformLayout();
            }
            strip.Visible = strip.Count > 0;
        }

        private AutoHideStrip Strip(State state)
        {
            AutoHideStrip strip;
            if (!_strips.TryGetValue(state, out strip))
            {
                strip = new AutoHideStrip(this, state);
                strip.Visible = false;
                _host.Controls.Add(strip);
                PlaceOuter(strip);
                _strips[state] = strip;
            }
            return strip;
        }

        private Zone CreateZone(State state, Size displaySize)
        {
            Zone zone = new Zone(state);
            zone.BackColor = BackColor;
            SizeZone(zone, displaySize);
            Splitter splitter = new Splitter();
            splitter.Dock = zone.Dock;
            zone.Splitter = splitter;
            ApplySplitterLook(splitter);
            _host.Controls.Add(zone);
            _host.Controls.Add(splitter);
            PlaceInner(zone);
            PlaceInner(splitter);
            _zones.Add(zone);
            return zone;
        }

        private static void SizeZone(Zone zone, Size displaySize)
        {
            if (zone.Horizontal)
            {
                zone.Height = Math.Max(24, displaySize.Height);
            }
            else
            {
                zone.Width = Math.Max(24, displaySize.Width);
            }
        }

        private void ApplySplitterLook(Splitter splitter)
        {
            if (splitter == null)
            {
                return;
            }
            if (_resizeBarColor != Color.Empty)
            {
                splitter.BackColor = _resizeBarColor;
            }
            if (splitter.Dock == DockStyle.Top || splitter.Dock == DockStyle.Bottom)
            {
                splitter.Height = _resizeBarVector;
            }
            else
            {
                splitter.Width = _resizeBarVector;
            }
        }

        private void RemoveZoneIfEmpty(Zone zone)
        {
            if (zone.Windows.Count > 0)
            {
                zone.PerformLayout();
                return;
            }
            _zones.Remove(zone);
            _host.Controls.Remove(zone.Splitter);
            _host.Controls.Remove(zone);
        }

        /// <summary>Docks the control just outside the inner control (it is laid out right before it).</summary>
        private void PlaceInner(Control control)
        {
            if (InnerControl != null && InnerControl.Parent == _host)
            {
                _host.Controls.SetChildIndex(control, _host.Controls.GetChildIndex(InnerControl) + 1);
            }
        }

        /// <summary>Docks the control just inside the outer control (it is laid out right after it).</summary>
        private void PlaceOuter(Control control)
        {
            if (OuterControl != null && OuterControl.Parent == _host)
            {
                _host.Controls.SetChildIndex(control, _host.Controls.GetChildIndex(OuterControl));
            }
        }
    }
}
