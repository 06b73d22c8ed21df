// Stand-in for the maker's font-table additions to PDFsharp (the served PDFsharp has none of
// them): DBFont is a font program kept in a database font table, and PdfDocument gains Fonts,
// Compress, FontsUsed, AddFonts and RemoveFonts, so that combined PDFs are stored without the
// font programs (each kept once in the table, by name) and get them back when read out. The
// PDF work is done by the PDFsharp package. Only TrueType programs (/FontFile2) are stored.
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;

namespace PdfSharp.Pdf {
    public class DBFont {
        public string name;
        /// <summary>The font program, unfiltered.</summary>
        public byte[] FontData;
        /// <summary>True until the font is written to the font table.</summary>
        public bool isNew;
        /// <summary>True when the stored row needs an update.</summary>
        public bool changed;

        public DBFont(string name, byte[] data, bool isNew) {
            this.name = name;
            FontData = data;
            this.isNew = isNew;
        }

        /// <summary>The font-file stream for a stored font program, for AddFonts.</summary>
        public static PdfDictionary FontExisting(byte[] data) {
            PdfDictionary fontFile = new PdfDictionary();
            fontFile.CreateStream(data);
            fontFile.Elements.SetInteger("/Length1", data.Length);
            return fontFile;
        }
    }

    public static class PdfDocumentFontExtensions {
        private static readonly ConditionalWeakTable<PdfDocument, Dictionary<string, DBFont>> fonts = new ConditionalWeakTable<PdfDocument, Dictionary<string, DBFont>>();

        extension(PdfDocument document) {
            /// <summary>The stored fonts by name, which Compress reuses and adds to.</summary>
            public Dictionary<string, DBFont> Fonts {
                get { Dictionary<string, DBFont> value; return fonts.TryGetValue(document, out value) ? value : null; }
                set { fonts.Remove(document); fonts.Add(document, value); }
            }

            /// <summary>
            /// The stored fonts the pages use (their font programs left out), each name in single
            /// quotes with inner quotes doubled, separated by commas.
            /// </summary>
            public string FontsUsed {
                get {
                    List<string> names = new List<string>();
                    foreach (PdfDictionary descriptor in Descriptors(document)) {
                        string name = Name(descriptor);
                        string quoted = "'" + name.Replace("'", "''") + "'";
                        if (!HasProgram(descriptor) && name.Length > 0 && !names.Contains(quoted)) names.Add(quoted);
                    }
                    return string.Join(",", names.ToArray());
                }
            }

            /// <summary>
            /// Takes each embedded TrueType program out of the pages into Fonts (a new DBFont for a
            /// name not stored yet; a stored name with other data keeps its program embedded), then
            /// compresses content streams and every other unfiltered stream.
            /// </summary>
            public void Compress(bool contentStreams, bool streams, bool storeFonts) {
                if (storeFonts) {
                    foreach (PdfDictionary descriptor in Descriptors(document)) {
                        PdfDictionary fontFile = descriptor.Elements.GetDictionary("/FontFile2");
                        if (fontFile == null || fontFile.Stream == null) continue;
                        string name = Name(descriptor);
                        byte[] data = fontFile.Stream.UnfilteredValue;
                        DBFont stored;
                        if (!document.Fonts.TryGetValue(name, out stored)) {
                            document.Fonts.Add(name, new DBFont(name, data, true));
                        } else if (!stored.FontData.SequenceEqual(data)) {
                            continue;
                        }
                        descriptor.Elements.Remove("/FontFile2");
                    }
                }
                document.Options.CompressContentStreams = contentStreams;
                if (streams) {
                    foreach (PdfObject obj in document.Internals.GetAllObjects()) {
                        PdfDictionary dict = obj as PdfDictionary;
                        if (dict != null && dict.Stream != null && !dict.Elements.ContainsKey("/Filter")) dict.Stream.Zip();
                    }
                }
            }

            /// <summary>Puts the given font programs (by name) back into the fonts that lack them.</summary>
            public void AddFonts(Dictionary<string, PdfDictionary> fontFiles) {
                foreach (PdfDictionary descriptor in Descriptors(document)) {
                    PdfDictionary fontFile;
                    if (HasProgram(descriptor) || !fontFiles.TryGetValue(Name(descriptor), out fontFile)) continue;
                    if (!fontFile.IsIndirect) {
                        document.Internals.AddObject(fontFile);
                        fontFile.Stream.Zip();
                    }
                    descriptor.Elements.SetReference("/FontFile2", fontFile);
                }
            }

            /// <summary>Leaves every font program out, so viewers use their own fonts.</summary>
            public void RemoveFonts() {
                foreach (PdfDictionary descriptor in Descriptors(document)) {
                    descriptor.Elements.Remove("/FontFile");
                    descriptor.Elements.Remove("/FontFile2");
                    descriptor.Elements.Remove("/FontFile3");
                }
            }
        }

        // The font descriptors of every font the pages (and the forms they draw) use, each once.
        private static List<PdfDictionary> Descriptors(PdfDocument document) {
            List<PdfDictionary> found = new List<PdfDictionary>();
            List<PdfDictionary> seen = new List<PdfDictionary>();
            foreach (PdfPage page in document.Pages) AddDescriptors(page.Elements.GetDictionary("/Resources"), found, seen);
            return found;
        }

        private static void AddDescriptors(PdfDictionary resources, List<PdfDictionary> found, List<PdfDictionary> seen) {
            if (resources == null || seen.Contains(resources)) return;
            seen.Add(resources);
            PdfDictionary fontDict = resources.Elements.GetDictionary("/Font");
            if (fontDict != null) {
                foreach (string key in fontDict.Elements.Keys) {
                    PdfDictionary font = fontDict.Elements.GetDictionary(key);
                    PdfArray descendants = font == null ? null : font.Elements.GetArray("/DescendantFonts");
                    if (descendants != null && descendants.Elements.Count > 0) font = descendants.Elements.GetDictionary(0);
                    PdfDictionary descriptor = font == null ? null : font.Elements.GetDictionary("/FontDescriptor");
                    if (descriptor != null && !found.Contains(descriptor)) found.Add(descriptor);
                }
            }
            PdfDictionary xObjects = resources.Elements.GetDictionary("/XObject");
            if (xObjects != null) {
                foreach (string key in xObjects.Elements.Keys) {
                    PdfDictionary xObject = xObjects.Elements.GetDictionary(key);
                    if (xObject != null) AddDescriptors(xObject.Elements.GetDictionary("/Resources"), found, seen);
                }
            }
        }

        private static string Name(PdfDictionary descriptor) {
            return (descriptor.Elements.GetName("/FontName") ?? "").TrimStart('/');
        }

        private static bool HasProgram(PdfDictionary descriptor) {
            return descriptor.Elements.ContainsKey("/FontFile") || descriptor.Elements.ContainsKey("/FontFile2") || descriptor.Elements.ContainsKey("/FontFile3");
        }
    }
}
