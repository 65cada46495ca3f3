// Stand-in for Codejock's Xtreme DockingPane ActiveX control (outside code that can't be had): the
// panes are tabs of one panel docked at the right of the form; each hosts the form whose window
// handle it is given, and ShowPane opens it. Only the members the preview window calls.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace XtremeDockingPane
{
    public enum DockingDirection { DockLeftOf, DockRightOf, DockTopOf, DockBottomOf }
    public enum VisualTheme { ThemeDefault = 0 }

    public class PaneSize
    {
        public int Width { get; private set; }
        public int Height { get; private set; }
        public void SetSize(int width, int height) { Width = width; Height = height; }
    }

    public class Pane
    {
        internal readonly TabPage Page = new TabPage();
        internal readonly AxXtremeDockingPane.AxDockingPane Owner;
        internal Pane Group;
        private int _handle;
        private bool _closed;

        internal Pane(AxXtremeDockingPane.AxDockingPane owner, int id, int width)
        {
            Owner = owner;
            Id = id;
            Width = width;
            Group = this;
        }

        public int Id { get; }
        internal int Width;
        public PaneSize MinTrackSize { get; } = new PaneSize();
        public string Title { get => Page.Text; set => Page.Text = value; }

        /// <summary>The window the pane shows: a form of this process, by its handle.</summary>
        public int Handle
        {
            get => _handle;
            set
            {
                _handle = value;
                if (Control.FromHandle(new IntPtr(value)) is Form form)
                {
                    form.TopLevel = false;
                    form.FormBorderStyle = FormBorderStyle.None;
                    form.Dock = DockStyle.Fill;
                    Page.Controls.Add(form);
                    form.Show();
                }
            }
        }

        public bool Closed
        {
            get => _closed;
            set { _closed = value; Owner.Aggiorna(); }
        }

        /// <summary>Puts the pane in the same tabbed group as another.</summary>
        public void AttachTo(Pane pane) => Group = pane.Group;
    }

    public class DockingPaneOptions
    {
        public bool ShowCaptionMaximizeButton { get; set; }
        public bool AlphaDockingContext { get; set; }
    }

    public class DockingPanePaintManager
    {
        public bool DrawCaptionIcon { get; set; }
        public bool DrawSingleTab { get; set; }
    }

    public class DockingPanePanelPaintManager
    {
        public Size IconSize { get; private set; }
        public void SetIconSize(int width, int height) => IconSize = new Size(width, height);
    }
}

namespace AxXtremeDockingPane
{
    using XtremeDockingPane;

    public class AxDockingPane : Control, ISupportInitialize
    {
        private readonly List<Pane> _panes = new List<Pane>();
        private readonly Panel _panel = new Panel { Dock = DockStyle.Right, Visible = false };
        private readonly TabControl _tabs = new TabControl { Dock = DockStyle.Fill };
        private AxXtremeCommandBars.AxCommandBars _commandBars;

        public AxDockingPane() => _panel.Controls.Add(_tabs);

        public AxHost.State OcxState { get; set; }
        public XtremeCommandBars.ImageManagerIcons Icons { get; } = new XtremeCommandBars.ImageManagerIcons();
        public DockingPaneOptions Options { get; } = new DockingPaneOptions();
        public DockingPanePaintManager PaintManager { get; } = new DockingPanePaintManager();
        public DockingPanePanelPaintManager PanelPaintManager { get; } = new DockingPanePanelPaintManager();
        public VisualTheme VisualTheme { get; set; }

        public void BeginInit() { }
        public void EndInit() { Visible = false; }

        /// <summary>The command bars that lay the client area out around the panes.</summary>
        public void SetCommandBars(object commandBars) => _commandBars = commandBars as AxXtremeCommandBars.AxCommandBars;

        /// <summary>
        /// Height, direction and neighbour are ignored in this stub: every pane becomes a tab of
        /// the one panel docked at the form's right, whereas the real control docks the new pane on
        /// the given side of the neighbour pane.
        /// </summary>
        public Pane CreatePane(int id, int width, int height, DockingDirection direction, Pane neighbour)
        {
            if (_panel.Parent == null) FindForm().Controls.Add(_panel);
            var pane = new Pane(this, id, width);
            _panes.Add(pane);
            Aggiorna();
            return pane;
        }

        public Pane FindPane(int id) => _panes.FirstOrDefault(p => p.Id == id);

        /// <summary>Opens the pane and brings its tab to the front.</summary>
        public void ShowPane(int id)
        {
            Pane pane = FindPane(id);
            if (pane == null) return;
            pane.Closed = false;
            _tabs.SelectedTab = pane.Page;
        }

        public void RecalcLayout() => _commandBars?.RecalcLayout();

        internal void Aggiorna()
        {
            var open = _panes.Where(p => !p.Closed).ToList();
            foreach (Pane p in _panes)
                if (p.Closed) _tabs.TabPages.Remove(p.Page);
                else if (!_tabs.TabPages.Contains(p.Page)) _tabs.TabPages.Add(p.Page);
            if (open.Count > 0) _panel.Width = open.Max(p => p.Width);
            _panel.Visible = open.Count > 0;
        }
    }
}
