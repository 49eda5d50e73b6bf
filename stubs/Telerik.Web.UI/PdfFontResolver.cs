// Stand-in for Telerik.Web.UI: fonts for the PDF export. PDFsharp cannot read fonts through GDI under
// Mono, so this resolver hands it a TrueType sans-serif font found in the system's font folders
// (DejaVu Sans, as Debian's fonts-dejavu-core installs it, else Liberation Sans, FreeSans or Arial).

using System;
using System.Collections.Generic;
using System.IO;
using PdfSharp.Fonts;

namespace Telerik.Web.UI
{
    internal class PdfFontResolver : IFontResolver
    {
        internal const string FamilyName = "GridExportSans";
        private static readonly object Lock = new object();
        private static readonly string[] RegularFiles = { "DejaVuSans.ttf", "LiberationSans-Regular.ttf", "FreeSans.ttf", "arial.ttf", "Arial.ttf" };
        private static readonly string[] BoldFiles = { "DejaVuSans-Bold.ttf", "LiberationSans-Bold.ttf", "FreeSansBold.ttf", "arialbd.ttf", "Arial Bold.ttf" };
        private readonly Dictionary<string, byte[]> _fonts = new Dictionary<string, byte[]>();
        private readonly string _regular;
        private readonly string _bold;

        private PdfFontResolver(string regular, string bold)
        {
            _regular = regular;
            _bold = bold;
        }

        // PDFsharp takes one resolver for the whole process; one set before (by the host) is kept.
        internal static void Register()
        {
            lock (Lock)
            {
                if (GlobalFontSettings.FontResolver != null) return;
                List<string> folders = new List<string>();
                string windows = Environment.GetFolderPath(Environment.SpecialFolder.Fonts);
                if (!string.IsNullOrEmpty(windows)) folders.Add(windows);
                string home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
                folders.Add("/usr/share/fonts");
                folders.Add("/usr/local/share/fonts");
                if (!string.IsNullOrEmpty(home))
                {
                    folders.Add(Path.Combine(home, ".fonts"));
                    folders.Add(Path.Combine(home, ".local/share/fonts"));
                }
                string regular = Find(folders, RegularFiles);
                if (regular == null)
                    throw new InvalidOperationException("The PDF export found no TrueType sans-serif font (DejaVu Sans, Liberation Sans, FreeSans or Arial) in the system's font folders.");
                string bold = Find(folders, BoldFiles) ?? regular;
                GlobalFontSettings.FontResolver = new PdfFontResolver(regular, bold);
            }
        }

        private static string Find(List<string> folders, string[] names)
        {
            foreach (string name in names)
            {
                foreach (string folder in folders)
                {
                    if (!Directory.Exists(folder)) continue;
                    try
                    {
                        string[] found = Directory.GetFiles(folder, name, SearchOption.AllDirectories);
                        if (found.Length > 0) return found[0];
                    }
                    catch (UnauthorizedAccessException)
                    {
                    }
                }
            }
            return null;
        }

        public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic)
        {
            // Every family maps to the one sans-serif font found; italic is simulated by PDFsharp.
            return new FontResolverInfo(isBold ? "bold" : "regular", false, isItalic);
        }

        public byte[] GetFont(string faceName)
        {
            lock (_fonts)
            {
                byte[] data;
                if (!_fonts.TryGetValue(faceName, out data))
                {
                    data = File.ReadAllBytes(faceName == "bold" ? _bold : _regular);
                    _fonts[faceName] = data;
                }
                return data;
            }
        }
    }
}
