// Stand-in for Telerik.Web.UI: the grid's PDF export, drawn with PDFsharp. The page size and margins
// come from ExportSettings.Pdf (pixels at 96 an inch), the page title heads each page, and the table
// repeats its header row on every page. PDFsharp takes its fonts from PdfFontResolver.

using System;
using System.Collections.Generic;
using System.IO;
using System.Web.UI.WebControls;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace Telerik.Web.UI
{
    internal static class PdfExport
    {
        private const double FontSize = 8;
        private const double Padding = 2;

        /// <summary>
        /// Lays the table out from its text alone. Column widths come from the measured text, and
        /// every cell uses one 8-point font in black, with a light gray header. Telerik's PDF
        /// export instead takes column widths and fonts from the grid's styles, such as a column's
        /// HeaderStyle.Width.
        /// </summary>
        internal static byte[] Render(GridPdfSettings settings, GridExportTable table)
        {
            PdfFontResolver.Register();
            PdfDocument document = new PdfDocument();
            document.Info.Title = settings.Title ?? string.Empty;
            document.Info.Author = settings.Author ?? string.Empty;
            document.Info.Creator = settings.Creator ?? string.Empty;
            if (!string.IsNullOrEmpty(settings.Producer)) document.Info.Elements.SetString("/Producer", settings.Producer);

            XPdfFontOptions options = new XPdfFontOptions(PdfFontEncoding.Unicode);
            XFont font = new XFont(PdfFontResolver.FamilyName, FontSize, XFontStyle.Regular, options);
            XFont bold = new XFont(PdfFontResolver.FamilyName, FontSize, XFontStyle.Bold, options);
            XFont titleFont = new XFont(PdfFontResolver.FamilyName, FontSize + 4, XFontStyle.Bold, options);

            double pageWidth = ToPoints(settings.PageWidth);
            double pageHeight = ToPoints(settings.PageHeight);
            double left = ToPoints(settings.PageLeftMargin);
            double right = ToPoints(settings.PageRightMargin);
            double top = ToPoints(settings.PageTopMargin);
            double bottom = ToPoints(settings.PageBottomMargin);
            double width = Math.Max(10, pageWidth - left - right);
            double lineHeight = font.GetHeight();

            // Measure on a scratch page so that the widths are known before the first page is drawn.
            double[] widths;
            using (XGraphics measure = XGraphics.CreateMeasureContext(new XSize(pageWidth, pageHeight), XGraphicsUnit.Point, XPageDirection.Downwards))
            {
                widths = ColumnWidths(measure, table, font, bold, width);
            }

            XGraphics g = null;
            double y = 0;
            string title = !string.IsNullOrEmpty(settings.PageTitle) ? settings.PageTitle : settings.Title;
            List<string[]> all = new List<string[]>();
            all.Add(table.Headers.ToArray());
            all.AddRange(table.Rows);
            for (int r = 0; r < all.Count; r++)
            {
                bool isHeader = r == 0;
                XFont rowFont = isHeader ? bold : font;
                List<List<string>> cellLines = new List<List<string>>();
                int lines = 1;
                if (g == null) g = NewPage(document, pageWidth, pageHeight, out y, top, left, width, title, titleFont);
                for (int c = 0; c < widths.Length; c++)
                {
                    List<string> wrapped = Wrap(g, c < all[r].Length ? all[r][c] : string.Empty, rowFont, widths[c] - 2 * Padding);
                    cellLines.Add(wrapped);
                    lines = Math.Max(lines, wrapped.Count);
                }
                double rowHeight = lines * lineHeight + 2 * Padding;
                if (!isHeader && y + rowHeight > pageHeight - bottom)
                {
                    g.Dispose();
                    g = NewPage(document, pageWidth, pageHeight, out y, top, left, width, title, titleFont);
                    y = DrawRow(g, all[0], WrapAll(g, all[0], bold, widths), bold, widths, left, y, lineHeight, true);
                }
                y = DrawRow(g, all[r], cellLines, rowFont, widths, left, y, lineHeight, isHeader);
            }
            if (g != null) g.Dispose();

            using (MemoryStream ms = new MemoryStream())
            {
                document.Save(ms, false);
                return ms.ToArray();
            }
        }

        private static XGraphics NewPage(PdfDocument document, double width, double height, out double y, double top, double left, double contentWidth, string title, XFont titleFont)
        {
            PdfPage page = document.AddPage();
            page.Width = XUnit.FromPoint(width);
            page.Height = XUnit.FromPoint(height);
            XGraphics g = XGraphics.FromPdfPage(page);
            y = top;
            if (!string.IsNullOrEmpty(title))
            {
                g.DrawString(title, titleFont, XBrushes.Black, new XRect(left, y, contentWidth, titleFont.GetHeight()), XStringFormats.TopLeft);
                y += titleFont.GetHeight() * 1.5;
            }
            return g;
        }

        private static List<List<string>> WrapAll(XGraphics g, string[] values, XFont font, double[] widths)
        {
            List<List<string>> result = new List<List<string>>();
            for (int c = 0; c < widths.Length; c++) result.Add(Wrap(g, c < values.Length ? values[c] : string.Empty, font, widths[c] - 2 * Padding));
            return result;
        }

        private static double DrawRow(XGraphics g, string[] values, List<List<string>> cellLines, XFont font, double[] widths, double left, double y, double lineHeight, bool header)
        {
            int lines = 1;
            foreach (List<string> l in cellLines) lines = Math.Max(lines, l.Count);
            double height = lines * lineHeight + 2 * Padding;
            double x = left;
            for (int c = 0; c < widths.Length; c++)
            {
                XRect cell = new XRect(x, y, widths[c], height);
                if (header) g.DrawRectangle(XBrushes.LightGray, cell);
                g.DrawRectangle(XPens.Gray, cell);
                for (int i = 0; i < cellLines[c].Count; i++)
                {
                    g.DrawString(cellLines[c][i], font, XBrushes.Black,
                        new XRect(x + Padding, y + Padding + i * lineHeight, widths[c] - 2 * Padding, lineHeight), XStringFormats.TopLeft);
                }
                x += widths[c];
            }
            return y + height;
        }

        // Each column gets its natural width (widest text, at most a third of the page) scaled to fit the page.
        private static double[] ColumnWidths(XGraphics g, GridExportTable table, XFont font, XFont bold, double available)
        {
            int n = table.Headers.Count;
            double[] widths = new double[n];
            for (int c = 0; c < n; c++)
            {
                double w = g.MeasureString(table.Headers[c], bold).Width;
                foreach (string[] row in table.Rows)
                {
                    if (c < row.Length && !string.IsNullOrEmpty(row[c])) w = Math.Max(w, g.MeasureString(row[c], font).Width);
                }
                widths[c] = Math.Min(w + 2 * Padding + 1, available / 3);
            }
            double total = 0;
            foreach (double w in widths) total += w;
            if (total > 0)
            {
                double scale = available / total;
                if (scale < 1 || total < available) for (int c = 0; c < n; c++) widths[c] *= scale;
            }
            return widths;
        }

        // Breaks a text into lines that fit the width: at spaces where it can, inside a word where it must.
        private static List<string> Wrap(XGraphics g, string text, XFont font, double width)
        {
            List<string> lines = new List<string>();
            foreach (string paragraph in (text ?? string.Empty).Replace("\r\n", "\n").Split('\n'))
            {
                string line = string.Empty;
                foreach (string word in paragraph.Split(' '))
                {
                    string candidate = line.Length == 0 ? word : line + " " + word;
                    if (g.MeasureString(candidate, font).Width <= width)
                    {
                        line = candidate;
                        continue;
                    }
                    if (line.Length > 0) lines.Add(line);
                    line = word;
                    while (line.Length > 1 && g.MeasureString(line, font).Width > width)
                    {
                        int cut = line.Length - 1;
                        while (cut > 1 && g.MeasureString(line.Substring(0, cut), font).Width > width) cut--;
                        lines.Add(line.Substring(0, cut));
                        line = line.Substring(cut);
                    }
                }
                lines.Add(line);
            }
            return lines;
        }

        private static double ToPoints(Unit unit)
        {
            switch (unit.Type)
            {
                case UnitType.Point: return unit.Value;
                case UnitType.Inch: return unit.Value * 72;
                case UnitType.Mm: return unit.Value * 72 / 25.4;
                case UnitType.Cm: return unit.Value * 72 / 2.54;
                case UnitType.Pica: return unit.Value * 12;
                default: return unit.Value * 0.75;
            }
        }
    }
}
