// Stand-in for GemBox.Document (GemBox.Document.dll): a Word document as a tree of sections,
// paragraphs, runs, fields, bookmarks and tables, with their formats, and a mail merge that fills
// merge fields from a DataRow. Docx.cs reads and writes the docx files with DocumentFormat.OpenXml.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using GemBox.Document.Tables;

namespace GemBox.Document
{
    public enum ElementType { DocumentModel, Section, Paragraph, Table, TableRow, TableCell, Run, SpecialCharacter, Field, BookmarkStart, BookmarkEnd, Other }
    public enum FieldType { Unsupported = 0, MergeField, Page, NumPages, Date, Time, Ref, Hyperlink, If, Toc }
    public enum SpecialCharacterType { LineBreak, Tab, PageBreak, ColumnBreak }
    public enum HorizontalAlignment { Left, Center, Right, Justify }
    public enum VerticalAlignment { Top, Center, Bottom }
    public enum UnderlineType { None, Single, Double, Dotted, Dashed, Wavy, Thick }
    public enum BorderStyle { None, Single, Dotted, DashLargeGap, DashSmallGap, DotDash, DotDotDash, Double, Triple, Thick }
    public enum LengthUnit { Point, Inch, Centimeter, Millimeter, Twip, Pixel, Emu }
    [Flags] public enum MultipleBorderTypes { None = 0, Left = 1, Right = 2, Top = 4, Bottom = 8, DiagonalDown = 16, DiagonalUp = 32, Outside = 15, All = 63 }
    public enum SingleBorderType { Left, Right, Top, Bottom, DiagonalDown, DiagonalUp }

    public static class ComponentInfo
    {
        /// <summary>The library's own key: kept as given, checked against nothing.</summary>
        public static void SetLicense(string serialKey) => _key = serialKey;
        private static string _key;
    }

    public struct Color : IEquatable<Color>
    {
        public Color(byte red, byte green, byte blue) { R = red; G = green; B = blue; IsEmpty = false; }
        public byte R { get; }
        public byte G { get; }
        public byte B { get; }
        public bool IsEmpty { get; private set; }
        public static Color Empty => new Color { IsEmpty = true };
        public static Color Black => new Color(0, 0, 0);
        public static Color DarkGreen => new Color(0, 128, 0);
        public static Color DarkMagenta => new Color(128, 0, 128);
        public static Color DarkYellow => new Color(128, 128, 0);
        public bool Equals(Color other) => IsEmpty == other.IsEmpty && R == other.R && G == other.G && B == other.B;
        public override bool Equals(object obj) => obj is Color c && Equals(c);
        public override int GetHashCode() => IsEmpty ? -1 : (R << 16) | (G << 8) | B;
        public static bool operator ==(Color a, Color b) => a.Equals(b);
        public static bool operator !=(Color a, Color b) => !a.Equals(b);
        internal string Hex => IsEmpty ? "auto" : $"{R:X2}{G:X2}{B:X2}";
        internal static Color FromHex(string hex) =>
            string.IsNullOrEmpty(hex) || hex == "auto" || hex.Length != 6 ? Empty
            : new Color(Convert.ToByte(hex.Substring(0, 2), 16), Convert.ToByte(hex.Substring(2, 2), 16), Convert.ToByte(hex.Substring(4, 2), 16));
    }

    public static class LengthUnitConverter
    {
        private static double PointsPer(LengthUnit unit)
        {
            switch (unit)
            {
                case LengthUnit.Inch: return 72;
                case LengthUnit.Centimeter: return 72 / 2.54;
                case LengthUnit.Millimeter: return 72 / 25.4;
                case LengthUnit.Twip: return 1.0 / 20;
                case LengthUnit.Pixel: return 0.75;
                case LengthUnit.Emu: return 1.0 / 12700;
                default: return 1;
            }
        }

        public static double Convert(double value, LengthUnit fromUnit, LengthUnit toUnit) => value * PointsPer(fromUnit) / PointsPer(toUnit);
    }

    public sealed class LoadOptions
    {
        public static LoadOptions DocxDefault { get; } = new LoadOptions();
    }

    public abstract class Element
    {
        protected Element(DocumentModel document) { Document = document; }
        public DocumentModel Document { get; internal set; }
        public Element Parent { get; internal set; }
        public abstract ElementType ElementType { get; }
        internal virtual IEnumerable<Element> Children => Enumerable.Empty<Element>();

        /// <summary>The elements below this one of the given type, in document order (all levels when recursive).</summary>
        public IEnumerable<Element> GetChildElements(bool recursive, ElementType elementType) =>
            Descendants(recursive).Where(e => e.ElementType == elementType).ToList();

        private IEnumerable<Element> Descendants(bool recursive)
        {
            foreach (Element child in Children)
            {
                yield return child;
                if (recursive)
                    foreach (Element d in child.Descendants(true)) yield return d;
            }
        }
    }

    /// <summary>A list of child elements that keeps their parent set.</summary>
    public class ElementCollection<T> : Collection<T> where T : Element
    {
        private readonly Element _owner;
        internal ElementCollection(Element owner) { _owner = owner; }
        protected override void InsertItem(int index, T item) { item.Parent = _owner; base.InsertItem(index, item); }
        protected override void SetItem(int index, T item) { item.Parent = _owner; base.SetItem(index, item); }
    }

    public class DocumentModel : Element
    {
        internal byte[] Package;

        public DocumentModel() : base(null)
        {
            Document = this;
            Sections = new ElementCollection<Section>(this);
            MailMerge = new MailMerge(this);
        }

        public override ElementType ElementType => ElementType.DocumentModel;
        public ElementCollection<Section> Sections { get; }
        public MailMerge MailMerge { get; }
        internal override IEnumerable<Element> Children => Sections;

        /// <summary>The document's bookmarks, each with its start and end, in document order.</summary>
        public BookmarkCollection Bookmarks
        {
            get
            {
                var starts = GetChildElements(true, ElementType.BookmarkStart).Cast<BookmarkStart>().ToList();
                var ends = GetChildElements(true, ElementType.BookmarkEnd).Cast<BookmarkEnd>().ToList();
                return new BookmarkCollection(starts.GroupBy(s => s.Name).Select(g => new Bookmark(g.First(), ends.FirstOrDefault(e => e.Name == g.Key))));
            }
        }

        /// <summary>
        /// The options argument is ignored here, and the file is always read as docx through
        /// Docx.Load. The library instead uses the options and can load other formats as well.
        /// </summary>
        public static DocumentModel Load(string path, LoadOptions options) => Docx.Load(path);
        /// <summary>
        /// This stub always writes docx, whatever the path's extension. The library's Save(path)
        /// picks the output format from the file extension, so a path ending in .pdf, for example,
        /// gives a PDF there.
        /// </summary>
        public void Save(string path) => Docx.Save(this, path);
    }

    public class BookmarkCollection : ReadOnlyCollection<Bookmark>
    {
        internal BookmarkCollection(IEnumerable<Bookmark> items) : base(items.ToList()) { }
        /// <summary>The bookmark of that name; Nothing when there is none.</summary>
        public Bookmark this[string name] => this.FirstOrDefault(b => b.Name == name);
    }

    public class Bookmark
    {
        internal Bookmark(BookmarkStart start, BookmarkEnd end) { Start = start; End = end; }
        public string Name => Start.Name;
        public BookmarkStart Start { get; }
        public BookmarkEnd End { get; }
    }

    public class PageMargins
    {
        public double Left { get; set; } = 72;
        public double Right { get; set; } = 72;
        public double Top { get; set; } = 72;
        public double Bottom { get; set; } = 72;
    }

    public class PageSetup
    {
        public double PageWidth { get; set; } = 595.3;
        public double PageHeight { get; set; } = 841.9;
        public PageMargins PageMargins { get; } = new PageMargins();
    }

    public class Section : Element
    {
        internal DocumentFormat.OpenXml.Wordprocessing.SectionProperties Properties;

        public Section(DocumentModel document) : base(document) { Blocks = new ElementCollection<Block>(this); }
        public override ElementType ElementType => ElementType.Section;
        public ElementCollection<Block> Blocks { get; }
        public PageSetup PageSetup { get; } = new PageSetup();
        internal override IEnumerable<Element> Children => Blocks;
    }

    public abstract class Block : Element
    {
        protected Block(DocumentModel document) : base(document) { }
    }

    /// <summary>Content kept as it was read (a content control, a custom element ...).</summary>
    public sealed class OtherBlock : Block
    {
        internal readonly DocumentFormat.OpenXml.OpenXmlElement Xml;
        internal OtherBlock(DocumentModel document, DocumentFormat.OpenXml.OpenXmlElement xml) : base(document) { Xml = xml; }
        public override ElementType ElementType => ElementType.Other;
    }

    public class ParagraphFormat
    {
        internal DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties Xml;
        public HorizontalAlignment? AlignmentValue;
        public HorizontalAlignment Alignment { get => AlignmentValue ?? HorizontalAlignment.Left; set => AlignmentValue = value; }
        internal double? SpaceBeforeValue, SpaceAfterValue;
        public double SpaceBefore { get => SpaceBeforeValue ?? 0; set => SpaceBeforeValue = value; }
        public double SpaceAfter { get => SpaceAfterValue ?? 0; set => SpaceAfterValue = value; }

        public ParagraphFormat Clone() => new ParagraphFormat
        {
            Xml = (DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties)Xml?.CloneNode(true),
            AlignmentValue = AlignmentValue, SpaceBeforeValue = SpaceBeforeValue, SpaceAfterValue = SpaceAfterValue
        };
    }

    public class Paragraph : Block, ElementCollectionOwner
    {
        public Paragraph(DocumentModel document) : base(document) { Inlines = new ElementCollection<Inline>(this); }
        public override ElementType ElementType => ElementType.Paragraph;
        public ElementCollection<Inline> Inlines { get; }
        public ParagraphFormat ParagraphFormat { get; set; } = new ParagraphFormat();
        internal override IEnumerable<Element> Children => Inlines;
        ElementCollection<Inline> ElementCollectionOwner.InlineList => Inlines;
    }

    public abstract class Inline : Element
    {
        protected Inline(DocumentModel document) : base(document) { }
    }

    public class CharacterFormat
    {
        internal DocumentFormat.OpenXml.Wordprocessing.RunProperties Xml;
        internal double? SizeValue;
        internal string FontNameValue;
        internal Color? FontColorValue, UnderlineColorValue;
        internal bool? BoldValue, ItalicValue, StrikethroughValue;
        internal UnderlineType? UnderlineValue;

        public double Size { get => SizeValue ?? 11; set => SizeValue = value; }
        public string FontName { get => FontNameValue ?? "Calibri"; set => FontNameValue = value; }
        public Color FontColor { get => FontColorValue ?? Color.Empty; set => FontColorValue = value; }
        public bool Bold { get => BoldValue ?? false; set => BoldValue = value; }
        public bool Italic { get => ItalicValue ?? false; set => ItalicValue = value; }
        public bool Strikethrough { get => StrikethroughValue ?? false; set => StrikethroughValue = value; }
        public UnderlineType UnderlineStyle { get => UnderlineValue ?? UnderlineType.None; set => UnderlineValue = value; }
        public Color UnderlineColor { get => UnderlineColorValue ?? Color.Empty; set => UnderlineColorValue = value; }

        public CharacterFormat Clone()
        {
            var c = (CharacterFormat)MemberwiseClone();
            c.Xml = (DocumentFormat.OpenXml.Wordprocessing.RunProperties)Xml?.CloneNode(true);
            return c;
        }
    }

    public class Run : Inline
    {
        public Run(DocumentModel document, string text) : base(document) { Text = text; }
        public override ElementType ElementType => ElementType.Run;
        public string Text { get; set; }
        public CharacterFormat CharacterFormat { get; set; } = new CharacterFormat();
    }

    public class SpecialCharacter : Inline
    {
        public SpecialCharacter(DocumentModel document, SpecialCharacterType characterType) : base(document) { CharacterType = characterType; }
        public override ElementType ElementType => ElementType.SpecialCharacter;
        public SpecialCharacterType CharacterType { get; }
        public CharacterFormat CharacterFormat { get; set; } = new CharacterFormat();
    }

    public class BookmarkStart : Inline
    {
        public BookmarkStart(DocumentModel document, string name) : base(document) { Name = name; }
        public override ElementType ElementType => ElementType.BookmarkStart;
        public string Name { get; }
    }

    public class BookmarkEnd : Inline
    {
        public BookmarkEnd(DocumentModel document, string name) : base(document) { Name = name; }
        public override ElementType ElementType => ElementType.BookmarkEnd;
        public string Name { get; }
    }

    /// <summary>Inline content kept as it was read (a picture, a hyperlink, a symbol ...).</summary>
    public sealed class OtherInline : Inline
    {
        internal readonly DocumentFormat.OpenXml.OpenXmlElement Xml;
        internal OtherInline(DocumentModel document, DocumentFormat.OpenXml.OpenXmlElement xml) : base(document) { Xml = xml; }
        public override ElementType ElementType => ElementType.Other;
    }

    /// <summary>A field: its instruction (such as "MERGEFIELD Name \* MERGEFORMAT") and the inlines of its shown result.</summary>
    public class Field : Inline, ElementCollectionOwner
    {
        public Field(DocumentModel document, FieldType fieldType, string instructionText) : base(document)
        {
            Instruction = (fieldType == FieldType.MergeField ? "MERGEFIELD " : "") + (instructionText ?? "");
            Result = new ElementCollection<Inline>(this);
        }

        internal string Instruction;
        internal CharacterFormat InstructionFormat = new CharacterFormat();
        public ElementCollection<Inline> Result { get; }
        public override ElementType ElementType => ElementType.Field;
        internal override IEnumerable<Element> Children => Result;
        ElementCollection<Inline> ElementCollectionOwner.InlineList => Result;

        public FieldType FieldType
        {
            get
            {
                string word = Instruction.Trim().Split(' ')[0].ToUpperInvariant();
                foreach (FieldType t in Enum.GetValues(typeof(FieldType)))
                    if (t != FieldType.Unsupported && t.ToString().ToUpperInvariant() == word) return t;
                return FieldType.Unsupported;
            }
        }

        /// <summary>The instruction after the field's type, e.g. " Name \* MERGEFORMAT" for a merge field.</summary>
        public string GetInstructionText()
        {
            string s = Instruction.TrimStart();
            int space = s.IndexOf(' ');
            return space < 0 ? "" : s.Substring(space);
        }
    }

    public class MailMerge
    {
        private readonly DocumentModel _document;
        internal MailMerge(DocumentModel document) { _document = document; }

        /// <summary>Replaces every merge field whose name is a column of the row by the row's value, in the field's format; other fields stay.</summary>
        public void Execute(DataRow row)
        {
            foreach (Field field in _document.GetChildElements(true, ElementType.Field).Cast<Field>().Where(f => f.FieldType == FieldType.MergeField).ToList())
            {
                string name = field.GetInstructionText();
                int sw = name.IndexOf('\\');
                name = (sw >= 0 ? name.Substring(0, sw) : name).Trim().Trim('"');
                DataColumn col = row.Table.Columns.Cast<DataColumn>().FirstOrDefault(c => string.Equals(c.ColumnName, name, StringComparison.OrdinalIgnoreCase));
                if (col == null || !(field.Parent is ElementCollectionOwner owner)) continue;
                CharacterFormat format = field.Result.OfType<Run>().FirstOrDefault()?.CharacterFormat.Clone() ?? field.InstructionFormat.Clone();
                ElementCollection<Inline> inlines = owner.InlineList;
                int index = inlines.IndexOf(field);
                inlines.RemoveAt(index);
                object value = row[col];
                inlines.Insert(index, new Run(_document, value == DBNull.Value ? "" : Convert.ToString(value)) { CharacterFormat = format });
            }
        }
    }

    /// <summary>What holds inlines: a paragraph, or a field's result.</summary>
    internal interface ElementCollectionOwner
    {
        ElementCollection<Inline> InlineList { get; }
    }
}

namespace GemBox.Document.Tables
{
    public enum TableRowHeightRule { AutoMatch, AtLeast, Exact }
    public enum TableWidthUnit { Auto, Point, Percentage }
    public enum TableCellTextDirection { LeftToRight, TopToBottom, BottomToTop }

    public class TableFormat
    {
        public bool AutomaticallyResizeToFitContents { get; set; } = true;
    }

    public class TableColumn
    {
        public TableColumn() { }
        public TableColumn(double preferredWidth) { PreferredWidth = preferredWidth; }
        /// <summary>Width in points.</summary>
        public double PreferredWidth { get; set; }
    }

    public class TableRowHeight
    {
        public TableRowHeight(double value, TableRowHeightRule rule) { Value = value; HeightRule = rule; }
        /// <summary>Height in points.</summary>
        public double Value { get; }
        public TableRowHeightRule HeightRule { get; }
    }

    public class TableWidth
    {
        public TableWidth(double value, TableWidthUnit unit) { Value = value; Unit = unit; }
        public double Value { get; }
        public TableWidthUnit Unit { get; }
    }

    public class TableRowFormat
    {
        public TableRowHeight Height { get; set; }
    }

    public class Border
    {
        public BorderStyle Style { get; set; } = BorderStyle.None;
        public Color Color { get; set; } = Color.Empty;
        /// <summary>Width in points.</summary>
        public double Width { get; set; }
    }

    public class Borders
    {
        internal readonly Dictionary<SingleBorderType, Border> Items = Enum.GetValues(typeof(SingleBorderType)).Cast<SingleBorderType>().ToDictionary(t => t, t => new Border());
        public Border this[SingleBorderType type] => Items[type];

        public void SetBorders(MultipleBorderTypes types, BorderStyle style, Color color, double width)
        {
            foreach (SingleBorderType t in Items.Keys)
                if (((int)types & (1 << (int)t)) != 0)
                {
                    Items[t].Style = style;
                    Items[t].Color = color;
                    Items[t].Width = width;
                }
        }

        internal bool Any => Items.Values.Any(b => b.Style != BorderStyle.None);
    }

    public class TableCellFormat
    {
        internal DocumentFormat.OpenXml.Wordprocessing.TableCellProperties Xml;
        public Borders Borders { get; private set; } = new Borders();
        public Color BackgroundColor { get; set; } = Color.Empty;
        public VerticalAlignment VerticalAlignment { get; set; } = VerticalAlignment.Top;
        public TableCellTextDirection TextDirection { get; set; } = TableCellTextDirection.LeftToRight;
        public bool WrapText { get; set; } = true;
        public bool FitText { get; set; }

        public void ClearFormatting()
        {
            Xml = null;
            Borders = new Borders();
            BackgroundColor = Color.Empty;
            VerticalAlignment = VerticalAlignment.Top;
            TextDirection = TableCellTextDirection.LeftToRight;
            WrapText = true;
            FitText = false;
        }
    }

    public class Table : Block
    {
        internal DocumentFormat.OpenXml.Wordprocessing.TableProperties Xml;

        public Table(DocumentModel document) : base(document)
        {
            Rows = new ElementCollection<TableRow>(this);
        }

        public Table(DocumentModel document, int rowCount, int columnCount) : this(document)
        {
            for (int r = 0; r < rowCount; r++)
            {
                var row = new TableRow(document);
                for (int c = 0; c < columnCount; c++) row.Cells.Add(new TableCell(document));
                Rows.Add(row);
            }
        }

        public override ElementType ElementType => ElementType.Table;
        public ElementCollection<TableRow> Rows { get; }
        public List<TableColumn> Columns { get; } = new List<TableColumn>();
        public TableFormat TableFormat { get; } = new TableFormat();
        internal override IEnumerable<Element> Children => Rows;
    }

    public class TableRow : Element
    {
        internal DocumentFormat.OpenXml.Wordprocessing.TableRowProperties Xml;
        public TableRow(DocumentModel document) : base(document) { Cells = new ElementCollection<TableCell>(this); }
        public override ElementType ElementType => ElementType.TableRow;
        public ElementCollection<TableCell> Cells { get; }
        public TableRowFormat RowFormat { get; } = new TableRowFormat();
        internal override IEnumerable<Element> Children => Cells;
    }

    public class TableCell : Element
    {
        public TableCell(DocumentModel document) : base(document) { Blocks = new ElementCollection<Block>(this); }
        public override ElementType ElementType => ElementType.TableCell;
        public ElementCollection<Block> Blocks { get; }
        public int ColumnSpan { get; set; } = 1;
        public int RowSpan { get; set; } = 1;
        public TableCellFormat CellFormat { get; } = new TableCellFormat();
        internal override IEnumerable<Element> Children => Blocks;
    }
}
