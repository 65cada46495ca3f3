// Stand-in for the BTIS MetaDraw control (a commercial vector-drawing renderer; not rebuilt).
// It reads a plain page format of its own, in twips (1/1440 inch), one item a line:
//   VDS <width> <height>
//   T <x> <y> <height> <text>        a text item, its top-left corner at x, y
// LoadPicture throws CMetaDrawException for a file in any other form; DrawPicture draws the page.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;

namespace BTIS.MetaDraw
{
    public enum PictureSource { FromFile }
    public enum PictureType { ptMetafile }

    public class CMetaDrawException : Exception
    {
        public CMetaDrawException(string message) : base(message) { }
    }

    public class MetaDraw : Control
    {
        /// <summary>A text item of the page, in twips.</summary>
        public sealed class TextItem
        {
            public int X, Y, Height;
            public string Text;
        }

        private readonly List<TextItem> _items = new List<TextItem>();

        public double OrigWidth { get; set; }
        public double OrigHeight { get; set; }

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
            OrigWidth = width;
            OrigHeight = height;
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
