// Stand-in for the BTIS MetaDraw control (a commercial vector-drawing renderer; not rebuilt).
// It reads a plain page format of its own, in twips (1/1440 inch), one item a line:
//   VDS <width> <height>
//   T <x> <y> <height> <text>        a text item, its top-left corner at x, y
// LoadPicture throws CMetaDrawException for a file in any other form; DrawPicture draws the page.
// As a control it shows the page at PicXSize x PicYSize twips (15 twips a pixel), scrolled by
// PicYOfs (a newly loaded page from its top); the wheel scrolls it, Ctrl+wheel zooms;
// ObjectsHitTest finds the text items at a point.
// The display properties that the preview window sets are kept and do nothing else.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Globalization;
using System.IO;
using System.Windows.Forms;

namespace BTIS.MetaDraw
{
    public enum PictureSource { FromFile }
    public enum PictureType { ptMetafile }
    public enum ScrollBarStyle { NoScroll, HorzScroll, VertScroll, BothScroll }
    public enum ScrollType { NoScrollMouse, LButtonBreakpoints, MButtonBreakpoints }
    public enum TextVAlign { TextVAlignTop, TextVAlignLowerCenter }
    public enum AutoScaleMode { amNone, amProportional }
    public enum MarkerType { mtEmptySquare, mtBeam, mtHMirror, mtVMirror, mtContralto }
    [Flags] public enum EditFlags { efSelect = 1, efMove = 2, efSizeX = 4, efSizeY = 8, efAdjust = 16, efReadOnlySelect = 32 }
    public enum EditMode { NoEdit, Edit }
    public enum EventMasks { emNone = 0, emProgress = 1 }
    [Flags] public enum HitTestFlags { htIgnoreDeny = 1, htAllHitsFound = 2, htSearchAll = 4 }
    /// <summary>Special handles; an object of the page has a handle above 10.</summary>
    public enum ObjHandle { eEmpty = 0, ePage = 1 }
    public enum ObjectTypes { otNone, otText }

    /// <summary>The marker colours, by marker type.</summary>
    public class MarkerColors
    {
        private readonly Dictionary<MarkerType, Color> _colors = new Dictionary<MarkerType, Color>();
        public Color this[MarkerType type] { get => _colors.TryGetValue(type, out Color c) ? c : Color.Black; set => _colors[type] = value; }
    }

    public class CMetaDrawException : Exception
    {
        public CMetaDrawException(string message) : base(message) { }
    }

    public class MetaDraw : Control, ISupportInitialize
    {
        /// <summary>A text item of the page, in twips.</summary>
        public sealed class TextItem
        {
            public int X, Y, Height;
            public string Text;
        }

        private readonly List<TextItem> _items = new List<TextItem>();

        private const int Twips = 15;
        private double _picYOfs;
        private ObjHandle _current;

        public MetaDraw()
        {
            DoubleBuffered = true;
            SetStyle(ControlStyles.Selectable, true);
        }

        public double OrigWidth { get; set; }
        public double OrigHeight { get; set; }
        public int PicWidth { get; set; }
        public int PicHeight { get; set; }
        public ScrollBarStyle ScrollBars { get; set; }
        public ScrollType ScrollMouse { get; set; }
        public TextVAlign TextVAlign { get; set; }
        public bool WarningForUnsupportedOperatingSystem { get; set; }
        public AutoScaleMode AutoScale { get; set; }
        public int MarkerSize { get; set; }
        public MarkerColors MarkerColor { get; } = new MarkerColors();
        public EditFlags EditFlags { get; set; }
        public EditMode EditMode { get; set; }
        public bool ScrollCheck { get; set; }
        public bool ScrollKeyboard { get; set; }
        public bool ShowInvisible { get; set; }
        public int GridWidth { get; set; }
        public int GridHeight { get; set; }
        public int UndoLevels { get; set; }
        public bool ObjSelected { get; set; }
        public bool PictureChanged { get; set; }
        public EventMasks EventMask { get; set; }

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>The shown size of the page, in twips.</summary>
        public double PicXSize { get; set; }
        public double PicYSize
        {
            get => _picYSize;
            set { _picYSize = value; PicYOfs = _picYOfs; Invalidate(); }
        }
        private double _picYSize;

        public double ZoomFactor => OrigWidth > 0 && PicXSize > 0 ? PicXSize / OrigWidth : 1;

        /// <summary>The vertical scroll, in twips, kept between 0 and the part of the page below the view.</summary>
        public double PicYOfs
        {
            get => _picYOfs;
            set { _picYOfs = Math.Max(0, Math.Min(value, PicYSize - ClientHeight)); Invalidate(); }
        }

        public double ClientHeight => ClientSize.Height * Twips;

        public double ClientToLogicX(int x) => x * Twips / ZoomFactor;
        public double ClientToLogicY(int y) => (y * Twips + PicYOfs) / ZoomFactor;

        /// <summary>The current object: after a hit test, the topmost text item hit.</summary>
        public ObjHandle Current
        {
            get => _current;
            set => _current = value;
        }

        public ObjectTypes ObjType => (int)_current > 10 && (int)_current - 11 < _items.Count ? ObjectTypes.otText : ObjectTypes.otNone;

        /// <summary>The current text item's text.</summary>
        public override string Text
        {
            get => ObjType == ObjectTypes.otText ? _items[(int)_current - 11].Text : base.Text;
            set => base.Text = value;
        }

        /// <summary>The number of text items at the logical point; the topmost becomes Current.</summary>
        public int ObjectsHitTest(double x, double y, HitTestFlags flags)
        {
            var hits = new List<int>();
            using (var bmp = new Bitmap(1, 1))
            using (var g = Graphics.FromImage(bmp))
                for (int i = 0; i < _items.Count; i++)
                    using (var font = new Font(FontFamily.GenericSansSerif, _items[i].Height, GraphicsUnit.World))
                    {
                        SizeF size = g.MeasureString(_items[i].Text, font);
                        if (x >= _items[i].X && x <= _items[i].X + size.Width && y >= _items[i].Y && y <= _items[i].Y + size.Height) hits.Add(i);
                    }
            if (hits.Count > 0) _current = (ObjHandle)(hits.Last() + 11);
            return hits.Count;
        }

        /// <summary>Removes the page's items; the page size stays.</summary>
        public void Clear()
        {
            _items.Clear();
            _current = ObjHandle.eEmpty;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (OrigWidth > 0 && OrigHeight > 0)
                DrawPicture(e.Graphics, new RectangleF(0, (float)(-PicYOfs / Twips), (float)(PicXSize / Twips), (float)(PicYSize / Twips)));
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            if ((ModifierKeys & Keys.Control) != 0)
            {
                double factor = e.Delta > 0 ? 1.1 : 1 / 1.1;
                PicXSize *= factor;
                PicYSize *= factor;
            }
            else
                PicYOfs -= e.Delta * 6;
            base.OnMouseWheel(e);
        }

        public void LoadPicture(string fileName, PictureSource source, PictureType type)
        {
            string[] lines = File.ReadAllLines(fileName);
            string[] size = lines.Length > 0 ? lines[0].Split(' ') : new string[0];
            if (size.Length != 3 || size[0] != "VDS" || !int.TryParse(size[1], out int width) || !int.TryParse(size[2], out int height) || width <= 0 || height <= 0)
                throw new CMetaDrawException("Not a page file: " + fileName);
            var items = new List<TextItem>();
            for (int i = 1; i < lines.Length; i++)
            {
                if (lines[i].Length == 0) continue;
                string[] f = lines[i].Split(new[] { ' ' }, 5);
                if (f.Length < 4 || f[0] != "T" || !int.TryParse(f[1], out int x) || !int.TryParse(f[2], out int y) || !int.TryParse(f[3], out int h))
                    throw new CMetaDrawException(string.Format(CultureInfo.InvariantCulture, "Line {0} not valid: {1}", i + 1, fileName));
                items.Add(new TextItem { X = x, Y = y, Height = h, Text = f.Length > 4 ? f[4] : "" });
            }
            _items.Clear();
            _items.AddRange(items);
            _current = ObjHandle.eEmpty;
            OrigWidth = width;
            OrigHeight = height;
            _picYOfs = 0;
            Invalidate();
        }

        /// <summary>Draws the page, white, with its text items, scaled into bounds.</summary>
        public void DrawPicture(Graphics g, RectangleF bounds)
        {
            var state = g.Save();
            g.FillRectangle(Brushes.White, bounds);
            g.TranslateTransform(bounds.X, bounds.Y);
            g.ScaleTransform(bounds.Width / (float)OrigWidth, bounds.Height / (float)OrigHeight);
            foreach (TextItem item in _items)
                using (var font = new Font(FontFamily.GenericSansSerif, item.Height, GraphicsUnit.World))
                    g.DrawString(item.Text, font, Brushes.Black, item.X, item.Y);
            g.Restore(state);
        }
    }
}
