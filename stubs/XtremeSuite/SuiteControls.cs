// Stand-in for Codejock's Xtreme SuiteControls ListView ActiveX control (outside code that can't
// be had), over a Windows Forms ListView: 1-based ListItems; setting Selected selects the item and
// raises ItemClick, as a click does. Only the members the preview window calls.
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace XtremeSuiteControls
{
    public class ListViewItem
    {
        internal readonly System.Windows.Forms.ListViewItem Item;
        internal readonly AxXtremeSuiteControls.AxListView Owner;

        internal ListViewItem(AxXtremeSuiteControls.AxListView owner, string text)
        {
            Owner = owner;
            Item = new System.Windows.Forms.ListViewItem(text) { Tag = this };
        }

        public object Tag { get; set; }
        public int Index => Item.Index + 1;

        /// <summary>Selecting an item raises ItemClick.</summary>
        public bool Selected
        {
            get => Owner.SelectedItem == this;
            set
            {
                Owner.Seleziona(value ? this : null);
                if (value) Owner.OnItemClick(this);
            }
        }

        /// <summary>The focused item, which becomes the selected one without an ItemClick.</summary>
        public bool Focused
        {
            get => Owner.SelectedItem == this;
            set => Owner.Seleziona(value ? this : null);
        }
    }

    public class ListItems : IEnumerable
    {
        private readonly List<ListViewItem> _items = new List<ListViewItem>();
        private readonly AxXtremeSuiteControls.AxListView _owner;

        internal ListItems(AxXtremeSuiteControls.AxListView owner) => _owner = owner;

        public int Count => _items.Count;
        public ListViewItem this[int index] => _items[index - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        /// <summary>
        /// Index, Key and Icon are ignored in this stub, so the item is always appended with no key
        /// or icon; the real list can insert at Index and look items up by Key.
        /// </summary>
        public ListViewItem Add(object Index = null, object Key = null, object Text = null, object Icon = null)
        {
            var item = new ListViewItem(_owner, Text?.ToString());
            _items.Add(item);
            _owner.Lista.Items.Add(item.Item);
            return item;
        }
    }
}

namespace AxXtremeSuiteControls
{
    using XtremeSuiteControls;

    public class _DListViewEvents_ItemClickEvent
    {
        public ListViewItem item;
        public _DListViewEvents_ItemClickEvent(ListViewItem item) => this.item = item;
    }

    public delegate void _DListViewEvents_ItemClickEventHandler(object sender, _DListViewEvents_ItemClickEvent e);

    public class AxListView : Control, ISupportInitialize
    {
        internal readonly ListView Lista = new ListView { Dock = DockStyle.Fill, View = View.List, MultiSelect = false, HideSelection = false };

        public event _DListViewEvents_ItemClickEventHandler ItemClick;

        public AxListView()
        {
            ListItems = new ListItems(this);
            Controls.Add(Lista);
            Lista.MouseClick += (s, e) =>
            {
                if (Lista.GetItemAt(e.X, e.Y)?.Tag is ListViewItem item) item.Selected = true;
            };
        }

        public AxHost.State OcxState { get; set; }
        public ListItems ListItems { get; }
        public ListViewItem SelectedItem { get; private set; }

        internal void Seleziona(ListViewItem item)
        {
            if (SelectedItem != null) SelectedItem.Item.Selected = false;
            SelectedItem = item;
            if (item != null) { item.Item.Selected = true; item.Item.Focused = true; }
        }

        public void BeginInit() { }
        public void EndInit() { }

        internal void OnItemClick(ListViewItem item) => ItemClick?.Invoke(this, new _DListViewEvents_ItemClickEvent(item));
    }
}
