// Stand-in for Codejock's Xtreme PropertyGrid ActiveX control (outside code that can't be had): it
// keeps the categories and items added to it and lists them in a tree. Only the members that the
// preview window's property module calls.
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;

namespace XtremePropertyGrid
{
    public enum PropertyItemType { PropertyItemString = 0, PropertyItemNumber = 1, PropertyItemBool = 2, PropertyItemColor = 3, PropertyItemCategory = 9, PropertyItemOption = 10, PropertyItemEnum = 11 }
    [System.Flags] public enum PropertyItemFlags { ItemHasEdit = 1, ItemHasExpandButton = 2, ItemHasComboButton = 4 }
    public enum XTPPropertyGridVisualTheme { xtpGridThemeDefault = 0 }

    public class PropertyGridItemColorEditor { }

    public class PropertyGridItemConstraints
    {
        private readonly List<KeyValuePair<string, object>> _constraints = new List<KeyValuePair<string, object>>();
        /// <summary>
        /// The choices are only stored in this stub and never shown, so no list of options appears,
        /// unlike the real grid, which offers them when the item is edited.
        /// </summary>
        public void Add(string caption, object value = null) => _constraints.Add(new KeyValuePair<string, object>(caption, value));
    }

    public class PropertyGridItem
    {
        internal readonly TreeNode Node = new TreeNode();
        internal readonly List<PropertyGridItem> Children = new List<PropertyGridItem>();
        private object _value;

        public int Id { get; set; }
        public PropertyItemType Type { get; internal set; }
        public string Description { get => Node.ToolTipText; set => Node.ToolTipText = value; }
        public PropertyItemFlags Flags { get; set; }
        public PropertyGridItemConstraints Constraints { get; } = new PropertyGridItemConstraints();
        public string Caption { get; internal set; }
        /// <summary>
        /// Nothing can be edited in this stub: each item shows only as a tree node reading
        /// "Caption: value", whereas the real grid gives each item an editor that fits its type.
        /// </summary>
        public object Value { get => _value; set { _value = value; Node.Text = value == null ? Caption : Caption + ": " + value; } }

        public bool Expanded
        {
            get => Node.IsExpanded;
            set { if (value) Node.Expand(); else Node.Collapse(); }
        }

        public PropertyGridItem AddChildItem(PropertyItemType type, string caption, object value = null)
        {
            var item = Crea(type, caption, value);
            Children.Add(item);
            Node.Nodes.Add(item.Node);
            return item;
        }

        internal static PropertyGridItem Crea(PropertyItemType type, string caption, object value)
        {
            PropertyGridItem item = type == PropertyItemType.PropertyItemBool ? new PropertyGridItemBool() : type == PropertyItemType.PropertyItemColor ? new PropertyGridItemColor() : new PropertyGridItem();
            item.Type = type;
            item.Caption = caption;
            item.Value = value;
            return item;
        }

        internal PropertyGridItem Trova(int id) => Id == id ? this : Children.Select(c => c.Trova(id)).FirstOrDefault(i => i != null);
    }

    public class PropertyGridItemBool : PropertyGridItem { }
    public class PropertyGridItemColor : PropertyGridItem { }

    public class PropertyGridItems
    {
        internal readonly List<PropertyGridItem> Items = new List<PropertyGridItem>();
        public int Count => Items.Count;
        public PropertyGridItem this[int index] => Items[index - 1];
    }
}

namespace AxXtremePropertyGrid
{
    using XtremePropertyGrid;

    public class AxPropertyGrid : Control, ISupportInitialize
    {
        private readonly TreeView _tree = new TreeView { Dock = DockStyle.Fill, ShowNodeToolTips = true };

        public AxPropertyGrid() => Controls.Add(_tree);

        public AxHost.State OcxState { get; set; }
        public XTPPropertyGridVisualTheme VisualTheme { get; set; }
        public PropertyGridItems Categories { get; } = new PropertyGridItems();

        public void BeginInit() { }
        public void EndInit() { }

        public PropertyGridItem AddCategory(string caption)
        {
            var item = PropertyGridItem.Crea(PropertyItemType.PropertyItemCategory, caption, null);
            Categories.Items.Add(item);
            _tree.Nodes.Add(item.Node);
            return item;
        }

        public PropertyGridItem FindItem(int id) => Categories.Items.Select(c => c.Trova(id)).FirstOrDefault(i => i != null);
    }
}
