// Stand-in for Crownwood DotNetMagic (Crownwood.DotNetMagic.Controls.TreeControl and Node): a tree
// whose top-level nodes can be drawn as groups, built on the WinForms TreeView. Written for the
// program's callers; not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.DotNetMagic.Controls
{
    /// <summary>Preset looks; Group draws the top-level nodes as group headers.</summary>
    public enum TreeControlStyles
    {
        Standard = 0,
        Explorer = 1,
        Navigator = 2,
        List = 3,
        Group = 4
    }

    /// <summary>What a click on a group header does.</summary>
    public enum ClickExpandAction
    {
        None = 0,
        Expand = 1,
        Toggle = 2
    }

    public class TreeControl : Control
    {
        private readonly TreeView _view = new TreeView();
        private readonly NodeCollection _nodes;
        private TreeControlStyles _treeStyle = TreeControlStyles.Standard;
        private Color _selectedBackColor = SystemColors.Highlight;

        public TreeControl()
        {
            _nodes = new NodeCollection(null, this);
            _view.Dock = DockStyle.Fill;
            _view.BorderStyle = BorderStyle.None;
            _view.HideSelection = false;
            _view.FullRowSelect = true;
            _view.ShowLines = false;
            _view.DrawMode = TreeViewDrawMode.OwnerDrawText;
            _view.DrawNode += View_DrawNode;
            _view.NodeMouseClick += View_NodeMouseClick;
            _view.DoubleClick += delegate { OnDoubleClick(EventArgs.Empty); };
            _view.Click += delegate { OnClick(EventArgs.Empty); };
            _view.KeyDown += delegate (object s, KeyEventArgs e) { OnKeyDown(e); };
            Controls.Add(_view);
            GroupFont = new Font(SystemFonts.DefaultFont, FontStyle.Bold);
            GroupSelectedForeColor = SystemColors.HotTrack;
            GroupHotForeColor = SystemColors.HotTrack;
        }

        public NodeCollection Nodes { get { return _nodes; } }

        public ImageList ImageList
        {
            get { return _view.ImageList; }
            set { _view.ImageList = value; }
        }

        public Node SelectedNode
        {
            get { return _view.SelectedNode == null ? null : _view.SelectedNode.Tag as Node; }
            set { _view.SelectedNode = value == null ? null : value.TreeNode; }
        }

        public bool AutoEdit
        {
            get { return _view.LabelEdit; }
            set { _view.LabelEdit = value; }
        }

        public override Color BackColor
        {
            get { return base.BackColor; }
            set { base.BackColor = value; _view.BackColor = value; }
        }

        public Color SelectedBackColor { get { return _selectedBackColor; } set { _selectedBackColor = value; _view.Invalidate(); } }
        public Color GroupSelectedForeColor { get; set; }
        public Color GroupHotForeColor { get; set; }
        public Font GroupFont { get; set; }
        public bool GroupArrows { get; set; }
        public ClickExpandAction GroupClickExpand { get; set; }

        /// <summary>Extra height of a group header; the tree view uses it as its row height.</summary>
        public int GroupExtraHeight
        {
            get { return _view.ItemHeight; }
            set { _view.ItemHeight = Math.Max(16, value + 6); }
        }

        /// <summary>Indent of the nodes under a group.</summary>
        public int GroupExtraLeft
        {
            get { return _view.Indent; }
            set { _view.Indent = Math.Max(value, 10); }
        }

        public void SetTreeControlStyle(TreeControlStyles style)
        {
            _treeStyle = style;
            _view.ShowRootLines = style != TreeControlStyles.Group;
            _view.ShowPlusMinus = style != TreeControlStyles.Group;
            _view.Invalidate();
        }

        private bool IsGroup(TreeNode treeNode)
        {
            return _treeStyle == TreeControlStyles.Group && treeNode.Parent == null;
        }

        private void View_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            _view.SelectedNode = e.Node;
            if (e.Button == MouseButtons.Left && IsGroup(e.Node) && GroupClickExpand != ClickExpandAction.None)
            {
                if (GroupClickExpand == ClickExpandAction.Toggle && e.Node.IsExpanded)
                {
                    e.Node.Collapse();
                }
                else
                {
                    e.Node.Expand();
                }
            }
        }

        private void View_DrawNode(object sender, DrawTreeNodeEventArgs e)
        {
            Node node = e.Node.Tag as Node;
            bool selected = (e.State & TreeNodeStates.Selected) != 0;
            bool group = IsGroup(e.Node);
            Font font = group ? GroupFont : (e.Node.NodeFont ?? _view.Font);
            Color fore = node != null && node.ForeColor != Color.Empty ? node.ForeColor : _view.ForeColor;
            Rectangle bounds = e.Bounds;
            if (group)
            {
                bounds = new Rectangle(bounds.X, bounds.Y, Math.Max(bounds.Width, _view.ClientSize.Width - bounds.X), bounds.Height);
                if (selected) fore = GroupSelectedForeColor;
                else if ((e.State & TreeNodeStates.Hot) != 0) fore = GroupHotForeColor;
            }
            else if (selected)
            {
                using (Brush b = new SolidBrush(_selectedBackColor))
                {
                    e.Graphics.FillRectangle(b, bounds);
                }
                fore = Color.White;
            }
            string text = e.Node.Text;
            if (group && GroupArrows)
            {
                text = (e.Node.IsExpanded ? "\u25BE " : "\u25B8 ") + text;
            }
            TextRenderer.DrawText(e.Graphics, text, font, bounds, fore, TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix);
        }
    }

    /// <summary>One node of a TreeControl; the program derives its menu nodes from it.</summary>
    public class Node
    {
        private readonly TreeNode _treeNode;
        private readonly NodeCollection _nodes;
        private Color _foreColor = Color.Empty;
        internal NodeCollection Owner;

        public Node() : this(string.Empty)
        {
        }

        public Node(string text)
        {
            _treeNode = new TreeNode(text);
            _treeNode.Tag = this;
            _nodes = new NodeCollection(this, null);
        }

        internal TreeNode TreeNode { get { return _treeNode; } }

        public string Text
        {
            get { return _treeNode.Text; }
            set { _treeNode.Text = value; }
        }

        public object Tag { get; set; }

        public NodeCollection Nodes { get { return _nodes; } }

        public Node Parent { get { return Owner == null ? null : Owner.ParentNode; } }

        public int ImageIndex
        {
            get { return _treeNode.ImageIndex; }
            set { _treeNode.ImageIndex = value; if (_treeNode.SelectedImageIndex < 0) _treeNode.SelectedImageIndex = value; }
        }

        public int SelectedImageIndex
        {
            get { return _treeNode.SelectedImageIndex; }
            set { _treeNode.SelectedImageIndex = value; }
        }

        public Color ForeColor
        {
            get { return _foreColor; }
            set { _foreColor = value; _treeNode.ForeColor = value; }
        }

        public bool Expanded
        {
            get { return _treeNode.IsExpanded; }
            set { if (value) _treeNode.Expand(); else _treeNode.Collapse(); }
        }

        public override string ToString()
        {
            return Text;
        }
    }

    /// <summary>The child nodes of a node, or the top-level nodes of a tree.</summary>
    public class NodeCollection : IEnumerable
    {
        private readonly List<Node> _list = new List<Node>();
        private readonly Node _parent;
        private readonly TreeControl _tree;

        internal NodeCollection(Node parent, TreeControl tree)
        {
            _parent = parent;
            _tree = tree;
        }

        internal Node ParentNode { get { return _parent; } }

        private TreeNodeCollection Target
        {
            get
            {
                if (_parent != null)
                {
                    return _parent.TreeNode.Nodes;
                }
                foreach (Control c in _tree.Controls)
                {
                    TreeView view = c as TreeView;
                    if (view != null) return view.Nodes;
                }
                return null;
            }
        }

        public int Count { get { return _list.Count; } }

        public Node this[int index] { get { return _list[index]; } }

        public Node Add(Node node)
        {
            if (node.Owner != null)
            {
                node.Owner.Remove(node);
            }
            _list.Add(node);
            node.Owner = this;
            Target.Add(node.TreeNode);
            return node;
        }

        public void Remove(Node node)
        {
            if (_list.Remove(node))
            {
                node.Owner = null;
                node.TreeNode.Remove();
            }
        }

        public void Clear()
        {
            foreach (Node node in _list)
            {
                node.Owner = null;
            }
            _list.Clear();
            Target.Clear();
        }

        public bool Contains(Node node)
        {
            return _list.Contains(node);
        }

        public IEnumerator GetEnumerator()
        {
            return _list.ToArray().GetEnumerator();
        }
    }
}
