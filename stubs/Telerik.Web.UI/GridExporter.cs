// Stand-in for Telerik.Web.UI: the grid's exports. Each writes a file to the HTTP response with its
// content type and a Content-Disposition naming ExportSettings.FileName: Excel as an HTML table (.xls)
// or as ExcelML (the XML spreadsheet format), CSV or other delimited text as ExportSettings.Csv says,
// Word as HTML in a .doc, and PDF drawn by PDFsharp (PdfExport.cs).

using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Web;
using System.Xml;

namespace Telerik.Web.UI
{
    internal class GridExportTable
    {
        public readonly List<string> Headers = new List<string>();
        public readonly List<Type> Types = new List<Type>();
        public readonly List<string[]> Rows = new List<string[]>();
    }

    internal static class GridExporter
    {
        internal static void Export(RadGrid grid, ExportType type, GridExportTable table)
        {
            GridExportSettings settings = grid.ExportSettings;
            if (type == ExportType.Pdf)
            {
                // Handlers get empty arguments here and cannot change what PdfExport.Render draws.
                // Telerik's GridPdfExportingArgs carries the grid's HTML in RawHTML, which a
                // handler may edit before the PDF is made.
                grid.OnPdfExporting(new GridPdfExportingArgs());
                byte[] pdf = PdfExport.Render(settings.Pdf, table);
                Send(grid, "application/pdf", settings.FileName, "pdf", pdf, settings.OpenInNewWindow);
                return;
            }

            string output;
            string contentType;
            string extension;
            switch (type)
            {
                case ExportType.Csv:
                    output = ToDelimited(table, settings.Csv);
                    contentType = settings.Csv.ColumnDelimiter == GridCsvDelimiter.Tab ? "text/tab-separated-values" : "text/csv";
                    extension = settings.Csv.FileExtension;
                    break;
                case ExportType.ExcelML:
                    output = ToExcelML(table);
                    contentType = "application/vnd.ms-excel";
                    extension = settings.Excel.FileExtension;
                    break;
                case ExportType.Word:
                    output = ToHtml(table, "urn:schemas-microsoft-com:office:word", "w");
                    contentType = "application/msword";
                    extension = "doc";
                    break;
                default:
                    // The Excel HTML export here is a plain bordered table of header and cell
                    // text. Telerik instead writes the grid's rendered HTML, with its styles.
                    output = ToHtml(table, "urn:schemas-microsoft-com:office:excel", "x");
                    contentType = "application/vnd.ms-excel";
                    extension = settings.Excel.FileExtension;
                    break;
            }
            GridExportingArgs args = new GridExportingArgs(type, output);
            grid.OnGridExporting(args);
            Send(grid, contentType, settings.FileName, extension, Encoding.UTF8.GetBytes(args.ExportOutput ?? string.Empty), settings.OpenInNewWindow);
        }

        private static string Delimiter(GridCsvDelimiter d)
        {
            switch (d)
            {
                case GridCsvDelimiter.Tab: return "\t";
                case GridCsvDelimiter.NewLine: return "\r\n";
                default: return ",";
            }
        }

        internal static string ToDelimited(GridExportTable table, GridCsvSettings csv)
        {
            string column = Delimiter(csv.ColumnDelimiter);
            string row = Delimiter(csv.RowDelimiter);
            StringBuilder sb = new StringBuilder();
            AppendDelimitedRow(sb, table.Headers.ToArray(), column, row);
            foreach (string[] values in table.Rows) AppendDelimitedRow(sb, values, column, row);
            return sb.ToString();
        }

        private static void AppendDelimitedRow(StringBuilder sb, string[] values, string column, string row)
        {
            for (int i = 0; i < values.Length; i++)
            {
                if (i > 0) sb.Append(column);
                string v = values[i] ?? string.Empty;
                // Every value, headers included, is always wrapped in double quotes, with inner
                // quotes doubled. Telerik's GridCsvSettings has an EncloseDataWithQuotes option
                // that can turn this quoting off.
                sb.Append('"').Append(v.Replace("\"", "\"\"")).Append('"');
            }
            sb.Append(row);
        }

        private static string ToHtml(GridExportTable table, string officeNamespace, string prefix)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<html xmlns:o=\"urn:schemas-microsoft-com:office:office\" xmlns:").Append(prefix).Append("=\"").Append(officeNamespace)
              .Append("\" xmlns=\"http://www.w3.org/TR/REC-html40\">\r\n<head><meta http-equiv=\"Content-Type\" content=\"text/html; charset=utf-8\" /></head>\r\n<body>\r\n<table border=\"1\">\r\n<thead><tr>");
            foreach (string h in table.Headers) sb.Append("<th>").Append(HttpUtility.HtmlEncode(h)).Append("</th>");
            sb.Append("</tr></thead>\r\n<tbody>\r\n");
            foreach (string[] values in table.Rows)
            {
                sb.Append("<tr>");
                foreach (string v in values) sb.Append("<td>").Append(HttpUtility.HtmlEncode(v)).Append("</td>");
                sb.Append("</tr>\r\n");
            }
            sb.Append("</tbody>\r\n</table>\r\n</body>\r\n</html>");
            return sb.ToString();
        }

        private const string SpreadsheetNs = "urn:schemas-microsoft-com:office:spreadsheet";

        private static string ToExcelML(GridExportTable table)
        {
            StringBuilder sb = new StringBuilder();
            XmlWriterSettings ws = new XmlWriterSettings();
            ws.Indent = true;
            ws.Encoding = Encoding.UTF8;
            using (StringWriter sw = new Utf8StringWriter(sb))
            using (XmlWriter w = XmlWriter.Create(sw, ws))
            {
                w.WriteStartDocument();
                w.WriteProcessingInstruction("mso-application", "progid=\"Excel.Sheet\"");
                w.WriteStartElement("", "Workbook", SpreadsheetNs);
                w.WriteAttributeString("xmlns", "ss", null, SpreadsheetNs);
                w.WriteAttributeString("xmlns", "x", null, "urn:schemas-microsoft-com:office:excel");
                w.WriteStartElement("", "Styles", SpreadsheetNs);
                w.WriteStartElement("", "Style", SpreadsheetNs);
                w.WriteAttributeString("ss", "ID", SpreadsheetNs, "header");
                w.WriteStartElement("", "Font", SpreadsheetNs);
                w.WriteAttributeString("ss", "Bold", SpreadsheetNs, "1");
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteStartElement("", "Worksheet", SpreadsheetNs);
                w.WriteAttributeString("ss", "Name", SpreadsheetNs, "Sheet1");
                w.WriteStartElement("", "Table", SpreadsheetNs);
                w.WriteStartElement("", "Row", SpreadsheetNs);
                foreach (string h in table.Headers) WriteCell(w, h, null, "header");
                w.WriteEndElement();
                foreach (string[] values in table.Rows)
                {
                    w.WriteStartElement("", "Row", SpreadsheetNs);
                    for (int i = 0; i < values.Length; i++) WriteCell(w, values[i], table.Types[i], null);
                    w.WriteEndElement();
                }
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndDocument();
            }
            return sb.ToString();
        }

        private static void WriteCell(XmlWriter w, string value, Type type, string style)
        {
            w.WriteStartElement("", "Cell", SpreadsheetNs);
            if (style != null) w.WriteAttributeString("ss", "StyleID", SpreadsheetNs, style);
            w.WriteStartElement("", "Data", SpreadsheetNs);
            decimal number;
            if (IsNumeric(type) && decimal.TryParse(value, NumberStyles.Number, CultureInfo.CurrentCulture, out number))
            {
                w.WriteAttributeString("ss", "Type", SpreadsheetNs, "Number");
                w.WriteString(number.ToString(CultureInfo.InvariantCulture));
            }
            else
            {
                w.WriteAttributeString("ss", "Type", SpreadsheetNs, "String");
                w.WriteString(value ?? string.Empty);
            }
            w.WriteEndElement();
            w.WriteEndElement();
        }

        private static bool IsNumeric(Type type)
        {
            if (type == null) return false;
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.Byte: case TypeCode.SByte: case TypeCode.Int16: case TypeCode.UInt16:
                case TypeCode.Int32: case TypeCode.UInt32: case TypeCode.Int64: case TypeCode.UInt64:
                case TypeCode.Single: case TypeCode.Double: case TypeCode.Decimal:
                    return true;
                default:
                    return false;
            }
        }

        private class Utf8StringWriter : StringWriter
        {
            public Utf8StringWriter(StringBuilder sb) : base(sb, CultureInfo.InvariantCulture) { }
            public override Encoding Encoding { get { return Encoding.UTF8; } }
        }

        private static void Send(RadGrid grid, string contentType, string fileName, string extension, byte[] content, bool attachment)
        {
            HttpResponse response = grid.Page != null ? grid.Page.Response : HttpContext.Current.Response;
            string name = (string.IsNullOrEmpty(fileName) ? "RadGridExport" : fileName) + "." + (extension ?? string.Empty).TrimStart('.');
            response.Clear();
            response.ClearHeaders();
            response.ContentType = contentType;
            if (contentType.StartsWith("text/", StringComparison.Ordinal)) response.Charset = "utf-8";
            response.AddHeader("Content-Disposition", (attachment ? "attachment" : "inline") + "; " + FileNameParameter(name));
            response.BinaryWrite(content);
            response.End();
        }

        // filename="..." in ASCII, and filename*= in UTF-8 when the name has other characters.
        private static string FileNameParameter(string name)
        {
            StringBuilder ascii = new StringBuilder();
            bool plain = true;
            foreach (char c in name)
            {
                if (c < 32 || c > 126 || c == '"' || c == '\\') { ascii.Append('_'); plain = false; }
                else ascii.Append(c);
            }
            string result = "filename=\"" + ascii + "\"";
            if (!plain) result += "; filename*=UTF-8''" + Uri.EscapeDataString(name);
            return result;
        }
    }
}
