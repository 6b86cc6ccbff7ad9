// Stand-in for Microsoft Word through its interop assembly (Microsoft.Office.Interop.Word): only the members 005_EmailSms WordInterop
// touches, with the parameters as Word's interop declares them (optional ByRef Object). There is no Word and no COM: a document is a .docx
// held in memory (its zip entries, XML ones as LINQ to XML). The mail merge fills the template's MERGEFIELD fields (w:fldSimple and
// w:fldChar/w:instrText, top-level fields in one paragraph; switches are ignored) from a tab-delimited data file (header line, then one
// record a line) into a new document, one copy of the body for each record; Fields.Update turns INCLUDEPICTURE fields into linked pictures;
// AddPicture puts a real picture (media part, relationship, DrawingML) into the document; SaveAs writes the .docx. There is no printer:
// PrintOut only counts the documents sent to it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Word
{
    /// <summary>
    /// Each Application keeps a list of open documents. Documents.Open and MailMerge.Execute append
    /// to it, Close removes one and Quit empties it, so after Execute the merged copy is what
    /// ActiveDocument returns. A Document owns its parts dictionary. Fields, Shapes, InlineShapes,
    /// Shape and InlineShape are new wrappers over that dictionary's XML, made on each access, so
    /// they change the document directly and see later edits. Picture builds the drawing run and
    /// registers its media part and relationships. Insert places that run in the body and returns
    /// the element that a Shape or InlineShape wraps.
    /// </summary>
    public enum WdMailMergeDestination { wdSendToNewDocument = 0 }
    public enum WdInlineShapeType { wdInlineShapePicture = 3, wdInlineShapeLinkedPicture = 4 }

    public class _Application
    {
        internal readonly List<Document> Open = new List<Document>();
        public static int Running; // instances made and not quit, as Word processes left running
        public _Application() => System.Threading.Interlocked.Increment(ref Running);
        /// <summary>
        /// Setting this only stores the value and shows or hides nothing, unlike Word, where
        /// setting Visible shows or hides its window.
        /// </summary>
        public bool Visible { get; set; }
        public Documents Documents => new Documents(this);
        public Document ActiveDocument => Open.LastOrDefault() ?? throw new COMException("This command is not available because no document is open.");
        public Template NormalTemplate { get; } = new Template();
        /// <summary>
        /// SaveChanges is ignored and open documents are dropped without saving, unlike Word, which
        /// saves, prompts or discards according to that argument.
        /// </summary>
        public void Quit([Optional] ref object SaveChanges) { Open.Clear(); System.Threading.Interlocked.Decrement(ref Running); }
    }

    public class Application : _Application { }

    public class Template { public bool Saved { get; set; } }

    public class Documents
    {
        readonly _Application _app;
        internal Documents(_Application app) { _app = app; }
        public Document Open(ref object FileName) => new Document(_app, (string)FileName, null);
    }

    public abstract class _Document
    {
        internal static readonly XNamespace W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main", WP = "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing",
            A = "http://schemas.openxmlformats.org/drawingml/2006/main", R = "http://schemas.openxmlformats.org/officeDocument/2006/relationships",
            Rel = "http://schemas.openxmlformats.org/package/2006/relationships", CT = "http://schemas.openxmlformats.org/package/2006/content-types";
        const string ImageRel = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/image", RelsName = "word/_rels/document.xml.rels";
        internal readonly _Application App;
        internal readonly Dictionary<string, object> Parts = new Dictionary<string, object>(); // zip entry name -> XDocument (.xml, .rels) or byte[]

        internal _Document(_Application app, string path, _Document copyOf)
        {
            App = app; MailMerge = new MailMerge(this);
            if (copyOf != null)
                foreach (var p in copyOf.Parts) Parts[p.Key] = p.Value is XDocument x ? new XDocument(x) : p.Value;
            else
                using (var zip = ZipFile.OpenRead(path))
                    foreach (var e in zip.Entries)
                        using (var s = e.Open())
                        {
                            var ms = new MemoryStream();
                            s.CopyTo(ms);
                            ms.Position = 0;
                            Parts[e.FullName] = Regex.IsMatch(e.FullName, @"\.(xml|rels)$") ? (object)XDocument.Load(ms, LoadOptions.PreserveWhitespace) : ms.ToArray();
                        }
            app.Open.Add((Document)this);
        }

        public MailMerge MailMerge { get; }
        /// <summary>
        /// This is a plain flag in this stub: SaveAs never sets it and edits never clear it, unlike
        /// Word, which sets Saved to true on saving and to false on a change.
        /// </summary>
        public bool Saved { get; set; }
        public Fields Fields => new Fields(this);
        public Shapes Shapes => new Shapes(this);
        public InlineShapes InlineShapes => new InlineShapes(this);
        /// <summary>
        /// SaveChanges is ignored and nothing is written, whereas Word uses that argument to decide
        /// whether to save first.
        /// </summary>
        public void Close([Optional] ref object SaveChanges) => App.Open.Remove((Document)this);
        public static int Printed; // documents sent to PrintOut
        public void PrintOut([Optional] ref object Background) => System.Threading.Interlocked.Increment(ref Printed);

        public void SaveAs(ref object FileName)
        {
            using (var zip = new ZipArchive(File.Create((string)FileName), ZipArchiveMode.Create))
                foreach (var p in Parts)
                    using (var s = zip.CreateEntry(p.Key).Open())
                        if (p.Value is XDocument x) x.Save(s, SaveOptions.DisableFormatting); else s.Write((byte[])p.Value, 0, ((byte[])p.Value).Length);
        }

        internal XDocument Xml(string name) => (XDocument)Parts[name];
        internal XElement Body => Xml("word/document.xml").Root.Element(W + "body");

        internal void Merge(string[] names, List<string[]> records)
        {
            if (records.Count == 0) throw new COMException("The mail merge data source holds no records.");
            XElement Fill(XElement root, string[] record)
            {
                ReplaceFields(root, (code, rPr) =>
                {
                    var name = FieldArgument(code, "MERGEFIELD");
                    if (name == null) return null;
                    var i = Array.FindIndex(names, n => n.Equals(name, StringComparison.OrdinalIgnoreCase));
                    return new XElement(W + "r", rPr == null ? null : new XElement(rPr), new XElement(W + "t", new XAttribute(XNamespace.Xml + "space", "preserve"), i >= 0 && i < record.Length ? record[i] : ""));
                });
                return root;
            }
            var body = Body;
            var content = body.Elements().Where(e => e.Name != W + "sectPr").ToList();
            content.ForEach(e => e.Remove());
            var at = body.Element(W + "sectPr");
            for (var i = 0; i < records.Count; i++)
            {
                var pageBreak = i > 0 ? new XElement(W + "p", new XElement(W + "r", new XElement(W + "br", new XAttribute(W + "type", "page")))) : null;
                var copy = Fill(new XElement("copy", pageBreak, content.Select(e => new XElement(e))), records[i]);
                if (at != null) at.AddBeforeSelf(copy.Elements()); else body.Add(copy.Elements());
            }
            foreach (var name in Parts.Keys.Where(k => Regex.IsMatch(k, @"^word/(header|footer)\d*\.xml$"))) Fill(Xml(name).Root, records[0]);
        }

        // Replaces each top-level field whose code `make` gives a replacement for (null leaves the field as it is).
        internal static void ReplaceFields(XElement root, Func<string, XElement, XElement> make)
        {
            foreach (var f in root.Descendants(W + "fldSimple").ToList())
            {
                var rep = make((string)f.Attribute(W + "instr"), f.Descendants(W + "rPr").FirstOrDefault());
                if (rep != null) f.ReplaceWith(rep);
            }
            foreach (var p in root.Descendants(W + "p").ToList())
            {
                int depth = 0;
                XElement begin = null;
                var code = new StringBuilder();
                var inCode = false;
                foreach (var r in p.Elements(W + "r").ToList())
                {
                    var type = (string)r.Element(W + "fldChar")?.Attribute(W + "fldCharType");
                    if (type == "begin" && depth++ == 0) { begin = r; code.Clear(); inCode = true; }
                    else if (type == "separate" && depth == 1) inCode = false;
                    else if (type == "end" && depth > 0 && --depth == 0)
                    {
                        var rep = make(code.ToString(), begin.Element(W + "rPr"));
                        if (rep == null) continue;
                        foreach (var e in begin.ElementsAfterSelf(W + "r").TakeWhile(e => e != r).ToList()) e.Remove();
                        r.Remove();
                        begin.ReplaceWith(rep);
                    }
                    else if (depth == 1 && inCode) code.Append((string)r.Element(W + "instrText"));
                }
            }
        }

        // The field's first argument (quoted or not, backslash escapes undone) when its keyword is `keyword`, else null.
        internal static string FieldArgument(string code, string keyword)
        {
            var m = Regex.Match(code ?? "", @"^\s*(\S+)\s+(?:""((?:\\.|[^""])*)""|(\S+))");
            if (!m.Success || !m.Groups[1].Value.Equals(keyword, StringComparison.OrdinalIgnoreCase)) return null;
            return Regex.Replace(m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value, @"\\(.)", "$1");
        }

        static float Dpi(float resolution) => resolution > 0 ? resolution : 96;
        static T Arg<T>(object o, T otherwise) => o == null || o is Missing ? otherwise : (T)Convert.ChangeType(o, typeof(T));

        // A run holding the picture: inline, or floating (anchor) at left/top; width/height in points default to the image's own size.
        internal XElement Picture(string file, object linkToFile, object saveWithDocument, bool anchor, object left = null, object top = null, object width = null, object height = null)
        {
            bool link = Arg(linkToFile, false), embed = !link || Arg(saveWithDocument, false);
            float w, h;
            using (var s = File.OpenRead(file)) using (var img = System.Drawing.Image.FromStream(s)) { w = img.Width * 72f / Dpi(img.HorizontalResolution); h = img.Height * 72f / Dpi(img.VerticalResolution); }
            long cx = (long)(Arg(width, w) * 12700), cy = (long)(Arg(height, h) * 12700), x = (long)(Arg(left, 0f) * 12700), y = (long)(Arg(top, 0f) * 12700);
            var blip = (embed ? $" r:embed=\"{AddImage(file)}\"" : "") + (link ? $" r:link=\"{AddRelationship("file:///" + file, true)}\"" : "");
            var id = Xml("word/document.xml").Descendants(WP + "docPr").Select(d => (int)d.Attribute("id")).DefaultIfEmpty(0).Max() + 1;
            var start = anchor
                ? $"<wp:anchor distT=\"0\" distB=\"0\" distL=\"0\" distR=\"0\" simplePos=\"0\" relativeHeight=\"{id}\" behindDoc=\"0\" locked=\"0\" layoutInCell=\"1\" allowOverlap=\"1\"><wp:simplePos x=\"0\" y=\"0\"/>" +
                  $"<wp:positionH relativeFrom=\"column\"><wp:posOffset>{x}</wp:posOffset></wp:positionH><wp:positionV relativeFrom=\"paragraph\"><wp:posOffset>{y}</wp:posOffset></wp:positionV>"
                : "<wp:inline distT=\"0\" distB=\"0\" distL=\"0\" distR=\"0\">";
            var run = XElement.Parse($"<w:r xmlns:w=\"{W}\" xmlns:wp=\"{WP}\" xmlns:a=\"{A}\" xmlns:r=\"{R}\" xmlns:pic=\"http://schemas.openxmlformats.org/drawingml/2006/picture\"><w:drawing>{start}" +
                $"<wp:extent cx=\"{cx}\" cy=\"{cy}\"/>{(anchor ? "<wp:wrapNone/>" : "")}<wp:docPr id=\"{id}\" name=\"Picture {id}\"/><a:graphic><a:graphicData uri=\"http://schemas.openxmlformats.org/drawingml/2006/picture\">" +
                $"<pic:pic><pic:nvPicPr><pic:cNvPr id=\"0\" name=\"{System.Security.SecurityElement.Escape(Path.GetFileName(file))}\"/><pic:cNvPicPr/></pic:nvPicPr><pic:blipFill><a:blip{blip}/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>" +
                $"<pic:spPr><a:xfrm><a:off x=\"0\" y=\"0\"/><a:ext cx=\"{cx}\" cy=\"{cy}\"/></a:xfrm><a:prstGeom prst=\"rect\"><a:avLst/></a:prstGeom></pic:spPr></pic:pic></a:graphicData></a:graphic>{(anchor ? "</wp:anchor>" : "</wp:inline>")}</w:drawing></w:r>");
            run.Attributes().Where(a => a.IsNamespaceDeclaration).Remove(); // the document's own declarations serve
            return run;
        }

        string AddImage(string file)
        {
            var ext = Path.GetExtension(file).TrimStart('.').ToLowerInvariant();
            var n = 1;
            while (Parts.ContainsKey($"word/media/image{n}.{ext}")) n++;
            Parts[$"word/media/image{n}.{ext}"] = File.ReadAllBytes(file);
            var types = Xml("[Content_Types].xml").Root;
            if (!types.Elements(CT + "Default").Any(d => ((string)d.Attribute("Extension")).Equals(ext, StringComparison.OrdinalIgnoreCase)))
                types.AddFirst(new XElement(CT + "Default", new XAttribute("Extension", ext), new XAttribute("ContentType", "image/" + (ext == "jpg" ? "jpeg" : ext))));
            return AddRelationship($"media/image{n}.{ext}", false);
        }

        string AddRelationship(string target, bool external)
        {
            var rels = Xml(RelsName).Root;
            var n = 1;
            while (rels.Elements().Any(e => (string)e.Attribute("Id") == "rId" + n)) n++;
            rels.Add(new XElement(Rel + "Relationship", new XAttribute("Id", "rId" + n), new XAttribute("Type", ImageRel), new XAttribute("Target", target), external ? new XAttribute("TargetMode", "External") : null));
            return "rId" + n;
        }

        internal LinkFormat Link(XElement shape)
        {
            var id = (string)shape.Descendants(A + "blip").FirstOrDefault()?.Attribute(R + "link");
            if (id == null) return null;
            var target = (string)Xml(RelsName).Root.Elements().First(e => (string)e.Attribute("Id") == id).Attribute("Target");
            return new LinkFormat(target.StartsWith("file:///") ? target.Substring(8) : target);
        }

        // Inserts a run at the range (before its run, or at the start of its paragraph); no range: the document's first paragraph.
        internal XElement Insert(XElement run, Range at)
        {
            var x = at?.At ?? Body.Descendants(W + "p").First();
            if (x.Name != W + "p") x.AddBeforeSelf(run);
            else if (x.Element(W + "pPr") != null) x.Element(W + "pPr").AddAfterSelf(run);
            else x.AddFirst(run);
            return run.Descendants().First(e => e.Name == WP + "inline" || e.Name == WP + "anchor");
        }
    }

    public class Document : _Document
    {
        internal Document(_Application app, string path, _Document copyOf) : base(app, path, copyOf) { }
    }

    public class MailMerge
    {
        readonly _Document _doc;
        string _dataSource;
        internal MailMerge(_Document doc) { _doc = doc; }
        /// <summary>
        /// This is ignored: Execute always makes a new document, unlike Word, where Destination
        /// chooses where the merge goes (new document, printer, e-mail and so on).
        /// </summary>
        public WdMailMergeDestination Destination { get; set; }
        public void OpenDataSource(string Name) => _dataSource = Name;

        public void Execute([Optional] ref object Pause)
        {
            if (_dataSource == null) throw new COMException("This method or property is not available because the document is not a mail merge main document.");
            var lines = File.ReadAllLines(_dataSource).Where(l => l.Length > 0).Select(l => l.Split('\t')).ToList();
            new Document(_doc.App, null, _doc).Merge(lines[0], lines.Skip(1).ToList());
        }
    }

    public class Fields
    {
        readonly _Document _doc;
        internal Fields(_Document doc) { _doc = doc; }

        public int Update()
        {
            _Document.ReplaceFields(_doc.Body, (code, rPr) =>
            {
                var file = _Document.FieldArgument(code, "INCLUDEPICTURE");
                return file != null && CanOpen(file) ? _doc.Picture(file, true, false, false) : null;
            });
            // This always returns 0, even when an INCLUDEPICTURE file cannot be opened and the
            // field is left as it is. Word returns 0 only when every field updates, otherwise the
            // index of the first field that failed.
            return 0;
        }

        // Not File.Exists: under Mono's MONO_IOMAP=all a Windows path (C:\MergeImages\x.jpg) is mapped when a file is opened, not by File.Exists.
        static bool CanOpen(string file)
        {
            try { File.OpenRead(file).Dispose(); return true; }
            catch (Exception) { return false; }
        }
    }

    public class Range
    {
        internal readonly XElement At;
        internal Range(XElement at) { At = at; }
    }

    public class LinkFormat
    {
        internal LinkFormat(string sourceFullName) { SourceFullName = sourceFullName; }
        public string SourceFullName { get; }
        public string SourcePath => SourceFullName.Substring(0, Math.Max(0, SourceFullName.LastIndexOfAny(new[] { '\\', '/' })));
    }

    public class Shapes : IEnumerable
    {
        readonly _Document _doc;
        internal Shapes(_Document doc) { _doc = doc; }
        // As Word's, live and in z-order (a new picture on top, last), the enumerator moving by index: deleting the current shape moves the next into its place.
        public IEnumerator GetEnumerator()
        {
            for (var i = 0; ; i++)
            {
                var shapes = _doc.Body.Descendants(_Document.WP + "anchor").OrderBy(x => (long?)x.Attribute("relativeHeight") ?? 0).ToList();
                if (i >= shapes.Count) yield break;
                yield return new Shape(_doc, shapes[i]);
            }
        }

        public Shape AddPicture(string FileName, [Optional] ref object LinkToFile, [Optional] ref object SaveWithDocument, [Optional] ref object Left, [Optional] ref object Top,
            [Optional] ref object Width, [Optional] ref object Height, [Optional] ref object Anchor) =>
            new Shape(_doc, _doc.Insert(_doc.Picture(FileName, LinkToFile, SaveWithDocument, true, Left, Top, Width, Height), Anchor as Range));
    }

    public class Shape
    {
        readonly _Document _doc;
        readonly XElement _x; // wp:anchor
        internal Shape(_Document doc, XElement x) { _doc = doc; _x = x; }
        public LinkFormat LinkFormat => _doc.Link(_x);
        public string Name => (string)_x.Element(_Document.WP + "docPr")?.Attribute("name");
        public float Left => Offset("positionH");
        public float Top => Offset("positionV");
        public float Width => (long)_x.Element(_Document.WP + "extent").Attribute("cx") / 12700f;
        public float Height => (long)_x.Element(_Document.WP + "extent").Attribute("cy") / 12700f;
        public Range Anchor => new Range(_x.Ancestors(_Document.W + "p").First());
        /// <summary>
        /// This does nothing in this stub, unlike Word, which selects the shape.
        /// </summary>
        public void Select([Optional] ref object Replace) { }
        public void Delete() => _x.Parent.Remove();
        float Offset(string position) => ((long?)_x.Element(_Document.WP + position)?.Element(_Document.WP + "posOffset") ?? 0) / 12700f;
    }

    public class InlineShapes : IEnumerable
    {
        readonly _Document _doc;
        internal InlineShapes(_Document doc) { _doc = doc; }
        public IEnumerator GetEnumerator() => _doc.Body.Descendants(_Document.WP + "inline").Select(x => new InlineShape(_doc, x)).ToList().GetEnumerator();

        public InlineShape AddPicture(string FileName, [Optional] ref object LinkToFile, [Optional] ref object SaveWithDocument, [Optional] ref object Range) =>
            new InlineShape(_doc, _doc.Insert(_doc.Picture(FileName, LinkToFile, SaveWithDocument, false), Range as Range));
    }

    public class InlineShape
    {
        readonly _Document _doc;
        readonly XElement _x; // wp:inline
        internal InlineShape(_Document doc, XElement x) { _doc = doc; _x = x; }
        public LinkFormat LinkFormat => _doc.Link(_x);
        public WdInlineShapeType Type => LinkFormat == null ? WdInlineShapeType.wdInlineShapePicture : WdInlineShapeType.wdInlineShapeLinkedPicture;
        public Range Range => new Range(_x.Ancestors(_Document.W + "r").First());
        /// <summary>
        /// This does nothing, unlike Word, where it selects the inline shape.
        /// </summary>
        public void Select() { }
        public void Delete() => _x.Parent.Remove();
    }
}
