// Stand-in for Codejock's Xtreme CommandBars ActiveX control (outside code that can't be had), as a
// plain Windows Forms control: the menu bar, the toolbars and the status bar become a MenuStrip,
// ToolStrips and a StatusStrip of the form that holds the control; a click, a pick in a combo box
// or Enter in an edit box raises Execute; ResizeClient reports the client area left free.
// Only the members the preview window calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace XtremeCommandBars
{
    public enum XTPControlType { xtpControlButton = 1, xtpControlPopup = 2, xtpControlComboBox = 5, xtpControlEdit = 6 }
    public enum XTPButtonStyle { xtpButtonAutomatic, xtpButtonCaption, xtpButtonIcon, xtpButtonIconAndCaption, xtpButtonIconAndCaptionBelow }
    public enum XTPBarPosition { xtpBarTop = 0, xtpBarBottom = 1, xtpBarLeft = 2, xtpBarRight = 3, xtpBarFloating = 4, xtpBarPopup = 5 }
    [Flags] public enum XTPToolBarFlags { xtpFlagAlignTop = 1, xtpFlagHideWrap = 0x100, xtpFlagStretched = 0x200 }
    public enum XTPCommandBarEditStyle { xtpEditStyleLeft, xtpEditStyleCenter, xtpEditStyleRight }
    [Flags] public enum XTPControlFlags { xtpFlagControlStretched = 0x100 }
    public enum XTPStatusPaneStyle { xtpStatusPaneNoBorders = 0x100, xtpStatusPaneStretch = 0x800 }

    /// <summary>A command of a bar, shown by one ToolStripItem.</summary>
    public class CommandBarControl
    {
        internal ToolStripItem Item;
        internal AxXtremeCommandBars.AxCommandBars Owner;
        private bool _visible = true;

        public XTPControlType Type { get; internal set; }
        public int Id { get; internal set; }
        public CommandBar Parent { get; internal set; }
        private bool _beginGroup;
        /// <summary>
        /// Stored only: xtpFlagControlStretched does not widen the item here, unlike Codejock,
        /// where a stretched control fills the free width of its bar.
        /// </summary>
        public XTPControlFlags Flags { get; set; }

        /// <summary>Text below the icon, or beside it.</summary>
        public XTPButtonStyle Style
        {
            get => Item.TextImageRelation == TextImageRelation.ImageAboveText ? XTPButtonStyle.xtpButtonIconAndCaptionBelow : XTPButtonStyle.xtpButtonAutomatic;
            set => Item.TextImageRelation = value == XTPButtonStyle.xtpButtonIconAndCaptionBelow ? TextImageRelation.ImageAboveText : TextImageRelation.ImageBeforeText;
        }

        /// <summary>Starts a group: a separator before the command.</summary>
        public bool BeginGroup
        {
            get => _beginGroup;
            set { if (value && !_beginGroup) Parent.Controls.Separa(this); _beginGroup = value; }
        }

        public string ToolTipText { get => Item.ToolTipText; set => Item.ToolTipText = value; }
        public virtual string Text { get => Item.Text; set => Item.Text = value; }
        public bool Enabled { get => Item.Enabled; set => Item.Enabled = value; }
        public bool Visible { get => _visible; set { _visible = value; Item.Visible = value; } }
        public int Width { get => Item.Width; set { Item.AutoSize = false; Item.Width = value; } }

        public bool Checked
        {
            get => (Item as ToolStripButton)?.Checked ?? (Item as ToolStripMenuItem)?.Checked ?? false;
            set
            {
                if (Item is ToolStripButton b) b.Checked = value;
                if (Item is ToolStripMenuItem m) m.Checked = value;
            }
        }

        /// <summary>Runs the command, as a click does.</summary>
        public void Execute() => Owner.OnExecute(this);
    }

    public class CommandBarPopup : CommandBarControl
    {
        public CommandBar CommandBar { get; internal set; }
    }

    public class CommandBarComboBox : CommandBarControl
    {
        private ToolStripComboBox Box => (ToolStripComboBox)Item;
        public XTPCommandBarEditStyle EditStyle { get; set; }
        /// <summary>
        /// Stored only: the ToolStripComboBox keeps its default editable style here, whereas in
        /// Codejock true turns the combo into a drop-down list whose text can't be typed.
        /// </summary>
        public bool DropDownListStyle { get; set; }
        public bool ThemedItems { get; set; }
        public void AddItem(string text) => Box.Items.Add(text);
    }

    public class CommandBarEdit : CommandBarControl
    {
        private ToolStripTextBox Box => (ToolStripTextBox)Item;
        public XTPCommandBarEditStyle EditStyle
        {
            get => (XTPCommandBarEditStyle)Box.TextBox.TextAlign;
            set => Box.TextBox.TextAlign = value == XTPCommandBarEditStyle.xtpEditStyleCenter ? HorizontalAlignment.Center : value == XTPCommandBarEditStyle.xtpEditStyleRight ? HorizontalAlignment.Right : HorizontalAlignment.Left;
        }
        /// <summary>
        /// Mapped to the tooltip in this stub, whereas Codejock draws the hint as grey text inside
        /// the edit box while it is empty.
        /// </summary>
        public string EditHint { get => Box.ToolTipText; set => Box.ToolTipText = value; }
        public bool ReadOnly { get => Box.ReadOnly; set => Box.ReadOnly = value; }
    }

    public class CommandBarControls : IEnumerable
    {
        private readonly List<CommandBarControl> _controls = new List<CommandBarControl>();
        private readonly CommandBar _bar;

        internal CommandBarControls(CommandBar bar) => _bar = bar;

        public int Count => _controls.Count;
        public CommandBarControl this[int index] => _controls[index - 1];
        public IEnumerator GetEnumerator() => _controls.GetEnumerator();

        /// <summary>Adds a command at the end of the bar.</summary>
        public CommandBarControl Add(XTPControlType type, int id, string caption)
        {
            bool menu = _bar.IsMenu;
            CommandBarControl control;
            ToolStripItem item;
            switch (type)
            {
                case XTPControlType.xtpControlPopup:
                    var popup = new CommandBarPopup();
                    var menuItem = menu ? new ToolStripMenuItem(caption) : (ToolStripDropDownItem)new ToolStripDropDownButton(caption);
                    popup.CommandBar = new CommandBar(_bar.Owner, caption, menuItem.DropDown, true);
                    control = popup;
                    item = menuItem;
                    break;
                case XTPControlType.xtpControlComboBox:
                    var combo = new ToolStripComboBox();
                    control = new CommandBarComboBox();
                    combo.ComboBox.SelectionChangeCommitted += (s, e) => control.Execute();
                    combo.KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter) control.Execute(); };
                    item = combo;
                    break;
                case XTPControlType.xtpControlEdit:
                    var edit = new ToolStripTextBox();
                    control = new CommandBarEdit();
                    edit.KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter) control.Execute(); };
                    item = edit;
                    break;
                default:
                    control = new CommandBarControl();
                    item = menu ? new ToolStripMenuItem(caption) : (ToolStripItem)new ToolStripButton(caption);
                    item.Click += (s, e) => control.Execute();
                    break;
            }
            control.Type = type;
            control.Id = id;
            control.Item = item;
            control.Owner = _bar.Owner;
            control.Parent = _bar;
            _controls.Add(control);
            _bar.Strip.Items.Add(item);
            return control;
        }

        internal void Separa(CommandBarControl control)
        {
            int index = _bar.Strip.Items.IndexOf(control.Item);
            if (index > 0) _bar.Strip.Items.Insert(index, new ToolStripSeparator());
        }
    }

    /// <summary>A bar: the menu bar, a toolbar or a popup bar.</summary>
    public class CommandBar
    {
        internal readonly ToolStrip Strip;
        internal readonly AxXtremeCommandBars.AxCommandBars Owner;
        internal readonly bool IsMenu;

        internal CommandBar(AxXtremeCommandBars.AxCommandBars owner, string title, ToolStrip strip, bool isMenu)
        {
            Owner = owner;
            Title = title;
            Strip = strip;
            IsMenu = isMenu;
            Controls = new CommandBarControls(this);
        }

        public string Title { get; set; }
        public CommandBarControls Controls { get; }
        /// <summary>
        /// Customizable and Closeable are stored only; this stub offers no customize dialog and no
        /// close button on a bar.
        /// </summary>
        public bool Customizable { get; set; }
        public bool Closeable { get; set; }
        public bool ShowGripper { get => Strip.GripStyle == ToolStripGripStyle.Visible; set => Strip.GripStyle = value ? ToolStripGripStyle.Visible : ToolStripGripStyle.Hidden; }
        public void EnableDocking(XTPToolBarFlags flags) => Strip.Stretch = flags.HasFlag(XTPToolBarFlags.xtpFlagStretched);

        /// <summary>The first command with this id on the bar (and, when recursive, in its popups).</summary>
        public CommandBarControl FindControl(XTPControlType type, int id, bool visible, bool recursive)
        {
            foreach (CommandBarControl c in Controls)
            {
                if (c.Id == id && c.Type == type && (!visible || c.Visible)) return c;
                if (recursive && c is CommandBarPopup p)
                {
                    var found = p.CommandBar.FindControl(type, id, visible, true);
                    if (found != null) return found;
                }
            }
            return null;
        }

        /// <summary>Shows a popup bar at the mouse pointer.</summary>
        public void ShowPopup()
        {
            ((ContextMenuStrip)Strip).Show(Cursor.Position);
        }
    }

    public class StatusBarPane
    {
        internal readonly ToolStripStatusLabel Label = new ToolStripStatusLabel();
        public string Text { get => Label.Text; set => Label.Text = value; }
        public bool Visible { get => Label.Visible; set => Label.Visible = value; }
        public int Width { get => Label.Width; set { Label.AutoSize = false; Label.Width = value; } }
        /// <summary>
        /// Kept only: this stub shows no icon in the pane, unlike Codejock, where the index picks
        /// an icon from the image manager.
        /// </summary>
        public int IconIndex { get; set; }
        public XTPStatusPaneStyle Style
        {
            get => Label.Spring ? XTPStatusPaneStyle.xtpStatusPaneStretch : XTPStatusPaneStyle.xtpStatusPaneNoBorders;
            set
            {
                Label.Spring = value == XTPStatusPaneStyle.xtpStatusPaneStretch;
                Label.TextAlign = Label.Spring ? ContentAlignment.MiddleLeft : ContentAlignment.MiddleCenter;
                Label.BorderSides = value == XTPStatusPaneStyle.xtpStatusPaneNoBorders ? ToolStripStatusLabelBorderSides.None : ToolStripStatusLabelBorderSides.All;
            }
        }
    }

    public class StatusBar
    {
        internal readonly StatusStrip Strip = new StatusStrip { Visible = false };

        /// <summary>
        /// Kept but never shown: this stub leaves the panes as they are, whereas Codejock shows
        /// this text in the status bar while no command is being tracked.
        /// </summary>
        public string IdleText { get; set; }
        public bool Visible { get => Strip.Visible; set => Strip.Visible = value; }

        public void RemoveAll()
        {
            Strip.Items.Clear();
        }

        /// <summary>
        /// The id is ignored and not stored, so panes here can only be reached through the returned
        /// object, unlike Codejock, where the id is the key that FindPane looks a pane up by.
        /// </summary>
        public StatusBarPane AddPane(int id)
        {
            var pane = new StatusBarPane();
            pane.Label.BorderSides = ToolStripStatusLabelBorderSides.All;
            Strip.Items.Add(pane.Label);
            return pane;
        }
    }

    public class CommandBarsOptions
    {
        internal AxXtremeCommandBars.AxCommandBars Owner;
        public bool IconsWithShadow { get; set; }
        public bool ShowExpandButtonAlways { get; set; }
        public bool LargeIcons { get; set; }
        public bool ShowTextBelowIcons { get; set; }
        public Size IconSize { get; private set; } = new Size(16, 16);
        public Size LargeIconSize { get; private set; } = new Size(24, 24);

        public void SetIconSize(bool large, int width, int height)
        {
            if (large) LargeIconSize = new Size(width, height); else IconSize = new Size(width, height);
            Owner?.AdattaIcone();
        }
    }

    public class PaintManager
    {
        public bool EnableAnimation { get; set; }
    }

    /// <summary>The icons of an image manager; this stand-in draws no icons and keeps none.</summary>
    public class ImageManagerIcons
    {
        public int Count { get; private set; }
        public void AddIcons(ImageManagerIcons icons) => Count += icons?.Count ?? 0;
    }
}

namespace AxXtremeCommandBars
{
    using XtremeCommandBars;

    public class _DCommandBarsEvents_ExecuteEvent
    {
        public CommandBarControl control;
        public _DCommandBarsEvents_ExecuteEvent(CommandBarControl control) => this.control = control;
    }

    public class _DCommandBarsEvents_ResizeClientEvent
    {
        public int left, top, right, bottom;
        public _DCommandBarsEvents_ResizeClientEvent(int left, int top, int right, int bottom)
        {
            this.left = left; this.top = top; this.right = right; this.bottom = bottom;
        }
    }

    public delegate void _DCommandBarsEvents_ExecuteEventHandler(object sender, _DCommandBarsEvents_ExecuteEvent e);
    public delegate void _DCommandBarsEvents_ResizeClientEventHandler(object sender, _DCommandBarsEvents_ResizeClientEvent e);

    public class AxImageManager : Control, ISupportInitialize
    {
        public AxHost.State OcxState { get; set; }
        public ImageManagerIcons Icons { get; } = new ImageManagerIcons();
        public void BeginInit() { }
        public void EndInit() { Visible = false; }
    }

    public class AxCommandBars : Control, ISupportInitialize
    {
        private readonly List<CommandBar> _bars = new List<CommandBar>();
        private Form _form;

        public event _DCommandBarsEvents_ExecuteEventHandler Execute;
        public event _DCommandBarsEvents_ResizeClientEventHandler ResizeClient;

        public AxCommandBars() => Options = new CommandBarsOptions { Owner = this };

        public AxHost.State OcxState { get; set; }
        public ImageManagerIcons Icons { get; } = new ImageManagerIcons();
        public CommandBarsOptions Options { get; }
        public PaintManager PaintManager { get; } = new PaintManager();
        public StatusBar StatusBar { get; } = new StatusBar();
        public CommandBar ActiveMenuBar { get; private set; }
        /// <summary>
        /// Stored only: this stub draws every bar with the default Windows Forms renderer, whereas
        /// Codejock redraws all bars in the chosen theme.
        /// </summary>
        public int VisualTheme { get; set; }
        public int Count => _bars.Count;
        public CommandBar this[int index] => _bars[index - 1];

        public void BeginInit() { }
        public void EndInit() { Visible = false; }

        public object GetDispatch() => this;

        private Form Modulo
        {
            get
            {
                if (_form == null)
                {
                    _form = FindForm();
                    _form.Controls.Add(StatusBar.Strip);
                    _form.Layout += (s, e) => BeginInvokeRecalc();
                }
                return _form;
            }
        }

        private void BeginInvokeRecalc()
        {
            if (_form.IsHandleCreated) _form.BeginInvoke((MethodInvoker)RecalcLayout); else RecalcLayout();
        }

        public void DeleteAll()
        {
            foreach (CommandBar bar in _bars) { Modulo.Controls.Remove(bar.Strip); bar.Strip.Dispose(); }
            _bars.Clear();
            ActiveMenuBar = null;
        }

        public CommandBar AddMenuBar(string title)
        {
            var strip = new MenuStrip { Text = title };
            ActiveMenuBar = new CommandBar(this, title, strip, true);
            _bars.Insert(0, ActiveMenuBar);
            Modulo.Controls.Add(strip);
            Modulo.MainMenuStrip = strip;
            strip.SendToBack();
            return ActiveMenuBar;
        }

        public CommandBar Add(string title, XTPBarPosition position)
        {
            CommandBar bar;
            if (position == XTPBarPosition.xtpBarPopup)
                bar = new CommandBar(this, title, new ContextMenuStrip(), true);
            else
            {
                var strip = new ToolStrip { Text = title, Dock = position == XTPBarPosition.xtpBarBottom ? DockStyle.Bottom : DockStyle.Top };
                bar = new CommandBar(this, title, strip, false);
                Modulo.Controls.Add(strip);
                strip.SendToBack();
                ActiveMenuBar?.Strip.SendToBack();
            }
            _bars.Add(bar);
            return bar;
        }

        /// <summary>The first command with this id, looked for on the toolbars before the menu bar.</summary>
        public CommandBarControl FindControl(XTPControlType type, int id, bool visible, bool recursive)
        {
            foreach (CommandBar bar in _bars.Where(b => b != ActiveMenuBar).Concat(new[] { ActiveMenuBar }).Where(b => b != null))
            {
                var found = bar.FindControl(type, id, visible, recursive);
                if (found != null) return found;
            }
            return null;
        }

        internal void OnExecute(CommandBarControl control) => Execute?.Invoke(this, new _DCommandBarsEvents_ExecuteEvent(control));

        /// <summary>Lays the bars out and reports the client area that the bars and docked panels leave free.</summary>
        public void RecalcLayout()
        {
            Form form = Modulo;
            Rectangle r = form.ClientRectangle;
            foreach (Control c in form.Controls)
            {
                if (!c.Visible) continue;
                switch (c.Dock)
                {
                    case DockStyle.Top: r.Y += c.Height; r.Height -= c.Height; break;
                    case DockStyle.Bottom: r.Height -= c.Height; break;
                    case DockStyle.Left: r.X += c.Width; r.Width -= c.Width; break;
                    case DockStyle.Right: r.Width -= c.Width; break;
                }
            }
            ResizeClient?.Invoke(this, new _DCommandBarsEvents_ResizeClientEvent(r.Left, r.Top, r.Right, Math.Max(r.Top, r.Bottom)));
        }

        internal void AdattaIcone()
        {
            foreach (CommandBar bar in _bars.Where(b => !b.IsMenu))
                bar.Strip.ImageScalingSize = Options.LargeIcons ? Options.LargeIconSize : Options.IconSize;
        }
    }
}
