// Stand-in for GemBox.Document's docx reading and writing (GemBox.Document.dll), done with
// DocumentFormat.OpenXml: the body becomes the element tree and is written back from it, while
// styles, headers, footers, pictures and the other parts of the package stay as they were.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using GemBox.Document.Tables;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace GemBox.Document
{
    internal static class Docx
    {
        private static double Twips(string v) => string.IsNullOrEmpty(v) ? 0 : double.Parse(v, CultureInfo.InvariantCulture) / 20;
        private static string ToTwips(double points) => ((int)Math.Round(points * 20)).ToString(CultureInfo.InvariantCulture);

        // ---------------------------------------------------------------- reading
        public static DocumentModel Load(string path)
        {
            var doc = new DocumentModel { Package = File.ReadAllBytes(path) };
            using (var ms = new MemoryStream(doc.Package))
            using (WordprocessingDocument word = WordprocessingDocument.Open(ms, false))
            {
                W.Body body = word.MainDocumentPart.Document.Body;
                var section = new Section(doc);
                var pending = new List<Inline>();
                foreach (OpenXmlElement e in body.ChildElements)
                {
                    if (e is W.SectionProperties last)
                    {
                        SetSection(section, last);
                        continue;
                    }
                    ReadBlock(doc, e, section.Blocks, pending);
                    if (e is W.Paragraph p && p.ParagraphProperties?.SectionProperties != null)
                    {
                        SetSection(section, p.ParagraphProperties.SectionProperties);
                        doc.Sections.Add(section);
                        section = new Section(doc);
                    }
                }
                if (section.Blocks.Count > 0 || section.Properties != null || doc.Sections.Count == 0) doc.Sections.Add(section);
            }
            return doc;
        }

        private static void SetSection(Section section, W.SectionProperties props)
        {
            section.Properties = (W.SectionProperties)props.CloneNode(true);
            W.PageSize size = props.GetFirstChild<W.PageSize>();
            if (size?.Width != null) section.PageSetup.PageWidth = size.Width.Value / 20.0;
            if (size?.Height != null) section.PageSetup.PageHeight = size.Height.Value / 20.0;
            W.PageMargin m = props.GetFirstChild<W.PageMargin>();
            if (m?.Left != null) section.PageSetup.PageMargins.Left = m.Left.Value / 20.0;
            if (m?.Right != null) section.PageSetup.PageMargins.Right = m.Right.Value / 20.0;
            if (m?.Top != null) section.PageSetup.PageMargins.Top = m.Top.Value / 20.0;
            if (m?.Bottom != null) section.PageSetup.PageMargins.Bottom = m.Bottom.Value / 20.0;
        }

        /// <summary>Reads one body-level element; bookmark marks between blocks go to the next paragraph (or the previous one for an end).</summary>
        private static void ReadBlock(DocumentModel doc, OpenXmlElement e, ElementCollection<Block> blocks, List<Inline> pending)
        {
            switch (e)
            {
                case W.Paragraph p:
                    Paragraph para = ReadParagraph(doc, p);
                    for (int i = pending.Count - 1; i >= 0; i--) para.Inlines.Insert(0, pending[i]);
                    pending.Clear();
                    blocks.Add(para);
                    break;
                case W.Table t:
                    blocks.Add(ReadTable(doc, t));
                    break;
                case W.BookmarkStart bs:
                    pending.Add(new BookmarkStart(doc, bs.Name?.Value));
                    break;
                case W.BookmarkEnd be:
                    string name = BookmarkName(e, be.Id?.Value);
                    if (name == null) break;
                    var end = new BookmarkEnd(doc, name);
                    if (blocks.Count > 0 && blocks[blocks.Count - 1] is Paragraph prev) prev.Inlines.Add(end); else pending.Add(end);
                    break;
                case W.SectionProperties _:
                    break;
                default:
                    blocks.Add(new OtherBlock(doc, e.CloneNode(true)));
                    break;
            }
        }

        private static string BookmarkName(OpenXmlElement anywhere, string id)
        {
            OpenXmlElement root = anywhere;
            while (root.Parent != null) root = root.Parent;
            return root.Descendants<W.BookmarkStart>().FirstOrDefault(b => b.Id?.Value == id)?.Name?.Value;
        }

        private static Paragraph ReadParagraph(DocumentModel doc, W.Paragraph p)
        {
            var para = new Paragraph(doc);
            W.ParagraphProperties pPr = p.ParagraphProperties;
            if (pPr != null)
            {
                var xml = (W.ParagraphProperties)pPr.CloneNode(true);
                xml.SectionProperties?.Remove();
                para.ParagraphFormat.Xml = xml;
                W.JustificationValues? jc = pPr.Justification?.Val?.Value;
                if (jc != null)
                    para.ParagraphFormat.AlignmentValue = jc == W.JustificationValues.Center ? HorizontalAlignment.Center
                        : jc == W.JustificationValues.Right || jc == W.JustificationValues.End ? HorizontalAlignment.Right
                        : jc == W.JustificationValues.Both ? HorizontalAlignment.Justify : HorizontalAlignment.Left;
                if (pPr.SpacingBetweenLines?.Before != null) para.ParagraphFormat.SpaceBeforeValue = Twips(pPr.SpacingBetweenLines.Before.Value);
                if (pPr.SpacingBetweenLines?.After != null) para.ParagraphFormat.SpaceAfterValue = Twips(pPr.SpacingBetweenLines.After.Value);
            }
            var stack = new Stack<Field>();   // fields being read: begin seen, end not yet
            var inInstruction = new Stack<bool>();
            void Add(Inline inline)
            {
                if (stack.Count == 0) para.Inlines.Add(inline);
                else if (!inInstruction.Peek()) stack.Peek().Result.Add(inline);
            }
            foreach (OpenXmlElement child in p.ChildElements)
            {
                switch (child)
                {
                    case W.ParagraphProperties _:
                        break;
                    case W.Run r:
                        CharacterFormat format = ReadFormat(r.RunProperties);
                        foreach (OpenXmlElement rc in r.ChildElements)
                        {
                            switch (rc)
                            {
                                case W.RunProperties _:
                                    break;
                                case W.FieldChar fc when fc.FieldCharType?.Value == W.FieldCharValues.Begin:
                                    // Every field read here gets FieldType.Unsupported whatever
                                    // its instruction says (also for simple fields below), unlike
                                    // GemBox.Document, which sets the field type from the
                                    // instruction's keyword.
                                    var field = new Field(doc, FieldType.Unsupported, "") { InstructionFormat = format.Clone() };
                                    field.Instruction = "";
                                    Add(field);
                                    stack.Push(field);
                                    inInstruction.Push(true);
                                    break;
                                case W.FieldChar fc when fc.FieldCharType?.Value == W.FieldCharValues.Separate:
                                    if (inInstruction.Count > 0) { inInstruction.Pop(); inInstruction.Push(false); }
                                    break;
                                case W.FieldChar fc when fc.FieldCharType?.Value == W.FieldCharValues.End:
                                    if (stack.Count > 0) { stack.Pop(); inInstruction.Pop(); }
                                    break;
                                case W.FieldCode code:
                                    if (stack.Count > 0 && inInstruction.Peek()) stack.Peek().Instruction += code.Text;
                                    break;
                                case W.Text t:
                                    Add(new Run(doc, t.Text) { CharacterFormat = format.Clone() });
                                    break;
                                case W.TabChar _:
                                    Add(new SpecialCharacter(doc, SpecialCharacterType.Tab) { CharacterFormat = format.Clone() });
                                    break;
                                case W.CarriageReturn _:
                                    Add(new SpecialCharacter(doc, SpecialCharacterType.LineBreak) { CharacterFormat = format.Clone() });
                                    break;
                                case W.Break br:
                                    SpecialCharacterType type = br.Type?.Value == W.BreakValues.Page ? SpecialCharacterType.PageBreak
                                        : br.Type?.Value == W.BreakValues.Column ? SpecialCharacterType.ColumnBreak : SpecialCharacterType.LineBreak;
                                    Add(new SpecialCharacter(doc, type) { CharacterFormat = format.Clone() });
                                    break;
                                default:
                                    // Pictures and any other run content not handled above are
                                    // kept only as a raw run of XML in an OtherInline, unlike
                                    // GemBox.Document, which reads pictures into Picture elements.
                                    var keep = new W.Run();
                                    if (r.RunProperties != null) keep.Append(r.RunProperties.CloneNode(true));
                                    keep.Append(rc.CloneNode(true));
                                    Add(new OtherInline(doc, keep));
                                    break;
                            }
                        }
                        break;
                    case W.SimpleField sf:
                        var simple = new Field(doc, FieldType.Unsupported, "") { Instruction = sf.Instruction?.Value ?? "" };
                        W.Run first = sf.GetFirstChild<W.Run>();
                        simple.InstructionFormat = ReadFormat(first?.RunProperties);
                        foreach (W.Run r in sf.Elements<W.Run>())
                            foreach (W.Text t in r.Elements<W.Text>())
                                simple.Result.Add(new Run(doc, t.Text) { CharacterFormat = ReadFormat(r.RunProperties) });
                        Add(simple);
                        break;
                    case W.BookmarkStart bs:
                        Add(new BookmarkStart(doc, bs.Name?.Value));
                        break;
                    case W.BookmarkEnd be:
                        string name = BookmarkName(p, be.Id?.Value);
                        if (name != null) Add(new BookmarkEnd(doc, name));
                        break;
                    default:
                        // Hyperlinks and any other paragraph child not handled above are kept only
                        // as raw XML in an OtherInline, unlike GemBox.Document, which reads
                        // hyperlinks into Hyperlink elements with their own inlines.
                        Add(new OtherInline(doc, child.CloneNode(true)));
                        break;
                }
            }
            return para;
        }

        private static CharacterFormat ReadFormat(W.RunProperties rPr)
        {
            var f = new CharacterFormat();
            if (rPr == null) return f;
            f.Xml = (W.RunProperties)rPr.CloneNode(true);
            if (rPr.Bold != null) f.BoldValue = rPr.Bold.Val?.Value ?? true;
            if (rPr.Italic != null) f.ItalicValue = rPr.Italic.Val?.Value ?? true;
            if (rPr.Strike != null) f.StrikethroughValue = rPr.Strike.Val?.Value ?? true;
            if (rPr.FontSize?.Val != null) f.SizeValue = double.Parse(rPr.FontSize.Val.Value, CultureInfo.InvariantCulture) / 2;
            if (rPr.RunFonts?.Ascii != null) f.FontNameValue = rPr.RunFonts.Ascii.Value;
            if (rPr.Color?.Val != null) f.FontColorValue = Color.FromHex(rPr.Color.Val.Value);
            if (rPr.Underline != null)
            {
                W.UnderlineValues? u = rPr.Underline.Val?.Value;
                f.UnderlineValue = u == null || u == W.UnderlineValues.None ? UnderlineType.None : u == W.UnderlineValues.Double ? UnderlineType.Double
                    : u == W.UnderlineValues.Dotted ? UnderlineType.Dotted : u == W.UnderlineValues.Dash ? UnderlineType.Dashed
                    : u == W.UnderlineValues.Wave ? UnderlineType.Wavy : u == W.UnderlineValues.Thick ? UnderlineType.Thick : UnderlineType.Single;
                if (rPr.Underline.Color != null) f.UnderlineColorValue = Color.FromHex(rPr.Underline.Color.Value);
            }
            return f;
        }

        private static Table ReadTable(DocumentModel doc, W.Table t)
        {
            var table = new Table(doc) { Xml = (W.TableProperties)t.GetFirstChild<W.TableProperties>()?.CloneNode(true) };
            if (table.Xml?.TableLayout?.Type?.Value == W.TableLayoutValues.Fixed) table.TableFormat.AutomaticallyResizeToFitContents = false;
            foreach (W.GridColumn gc in t.GetFirstChild<W.TableGrid>()?.Elements<W.GridColumn>() ?? Enumerable.Empty<W.GridColumn>())
                table.Columns.Add(new TableColumn(Twips(gc.Width?.Value)));
            var openSpans = new Dictionary<int, TableCell>();   // grid column -> cell whose rows continue below
            foreach (W.TableRow tr in t.Elements<W.TableRow>())
            {
                var row = new TableRow(doc) { Xml = (W.TableRowProperties)tr.TableRowProperties?.CloneNode(true) };
                W.TableRowHeight h = tr.TableRowProperties?.GetFirstChild<W.TableRowHeight>();
                if (h?.Val != null)
                    row.RowFormat.Height = new TableRowHeight(h.Val.Value / 20.0, h.HeightType?.Value == W.HeightRuleValues.Exact ? TableRowHeightRule.Exact
                        : h.HeightType?.Value == W.HeightRuleValues.Auto ? TableRowHeightRule.AutoMatch : TableRowHeightRule.AtLeast);
                int gridCol = 0;
                foreach (W.TableCell tc in tr.Elements<W.TableCell>())
                {
                    W.TableCellProperties tcPr = tc.TableCellProperties;
                    int span = tcPr?.GridSpan?.Val?.Value ?? 1;
                    W.VerticalMerge vm = tcPr?.VerticalMerge;
                    if (vm != null && (vm.Val == null || vm.Val.Value == W.MergedCellValues.Continue) && openSpans.TryGetValue(gridCol, out TableCell above))
                    {
                        above.RowSpan++;
                        gridCol += span;
                        continue;
                    }
                    var cell = new TableCell(doc) { ColumnSpan = span };
                    ReadCellFormat(cell.CellFormat, tcPr);
                    var pending = new List<Inline>();
                    foreach (OpenXmlElement e in tc.ChildElements)
                        if (!(e is W.TableCellProperties)) ReadBlock(doc, e, cell.Blocks, pending);
                    row.Cells.Add(cell);
                    if (vm != null) openSpans[gridCol] = cell; else openSpans.Remove(gridCol);
                    gridCol += span;
                }
                table.Rows.Add(row);
            }
            return table;
        }

        private static readonly Dictionary<BorderStyle, W.BorderValues> BorderMap = new Dictionary<BorderStyle, W.BorderValues>
        {
            { BorderStyle.None, W.BorderValues.None }, { BorderStyle.Single, W.BorderValues.Single }, { BorderStyle.Dotted, W.BorderValues.Dotted },
            { BorderStyle.DashLargeGap, W.BorderValues.Dashed }, { BorderStyle.DashSmallGap, W.BorderValues.DashSmallGap }, { BorderStyle.DotDash, W.BorderValues.DotDash },
            { BorderStyle.DotDotDash, W.BorderValues.DotDotDash }, { BorderStyle.Double, W.BorderValues.Double }, { BorderStyle.Triple, W.BorderValues.Triple },
            { BorderStyle.Thick, W.BorderValues.Thick },
        };

        private static void ReadCellFormat(TableCellFormat f, W.TableCellProperties tcPr)
        {
            if (tcPr == null) return;
            f.Xml = (W.TableCellProperties)tcPr.CloneNode(true);
            if (tcPr.Shading?.Fill != null) f.BackgroundColor = Color.FromHex(tcPr.Shading.Fill.Value);
            W.TableVerticalAlignmentValues? v = tcPr.TableCellVerticalAlignment?.Val?.Value;
            if (v != null) f.VerticalAlignment = v == W.TableVerticalAlignmentValues.Center ? VerticalAlignment.Center : v == W.TableVerticalAlignmentValues.Bottom ? VerticalAlignment.Bottom : VerticalAlignment.Top;
            W.TextDirectionValues? d = tcPr.TextDirection?.Val?.Value;
            if (d != null) f.TextDirection = d == W.TextDirectionValues.BottomToTopLeftToRight ? TableCellTextDirection.BottomToTop
                : d == W.TextDirectionValues.TopToBottomRightToLeft ? TableCellTextDirection.TopToBottom : TableCellTextDirection.LeftToRight;
            if (tcPr.NoWrap != null) f.WrapText = false;
            if (tcPr.TableCellFitText != null) f.FitText = true;
            W.TableCellBorders b = tcPr.TableCellBorders;
            if (b == null) return;
            void Read(SingleBorderType type, W.BorderType border)
            {
                if (border == null) return;
                Border target = f.Borders[type];
                W.BorderValues? val = border.Val?.Value;
                target.Style = BorderMap.FirstOrDefault(kv => val != null && kv.Value == val.Value && kv.Key != BorderStyle.None).Key;
                if (val != null && target.Style == BorderStyle.None && val != W.BorderValues.None && val != W.BorderValues.Nil) target.Style = BorderStyle.Single;
                target.Color = Color.FromHex(border.Color?.Value);
                target.Width = (border.Size?.Value ?? 4) / 8.0;
            }
            Read(SingleBorderType.Left, (W.BorderType)b.LeftBorder ?? b.StartBorder);
            Read(SingleBorderType.Right, (W.BorderType)b.RightBorder ?? b.EndBorder);
            Read(SingleBorderType.Top, b.TopBorder);
            Read(SingleBorderType.Bottom, b.BottomBorder);
            Read(SingleBorderType.DiagonalDown, b.TopLeftToBottomRightCellBorder);
            Read(SingleBorderType.DiagonalUp, b.TopRightToBottomLeftCellBorder);
        }

        // ---------------------------------------------------------------- writing
        public static void Save(DocumentModel doc, string path)
        {
            using (var ms = new MemoryStream())
            {
                if (doc.Package != null) ms.Write(doc.Package, 0, doc.Package.Length);
                using (WordprocessingDocument word = doc.Package != null ? WordprocessingDocument.Open(ms, true) : WordprocessingDocument.Create(ms, WordprocessingDocumentType.Document))
                {
                    MainDocumentPart main = word.MainDocumentPart ?? word.AddMainDocumentPart();
                    if (main.Document == null) main.Document = new W.Document(new W.Body());
                    W.Body body = main.Document.Body ?? main.Document.AppendChild(new W.Body());
                    body.RemoveAllChildren();
                    var ids = new Dictionary<string, int>();
                    for (int s = 0; s < doc.Sections.Count; s++)
                    {
                        Section section = doc.Sections[s];
                        foreach (Block block in section.Blocks) body.Append(WriteBlock(block, ids));
                        W.SectionProperties props = (W.SectionProperties)section.Properties?.CloneNode(true) ?? new W.SectionProperties();
                        if (s == doc.Sections.Count - 1)
                            body.Append(props);
                        else
                        {
                            if (!(body.LastChild is W.Paragraph last)) body.Append(last = new W.Paragraph());
                            (last.ParagraphProperties ?? last.PrependChild(new W.ParagraphProperties())).Append(props);
                        }
                    }
                    main.Document.Save();
                }
                File.WriteAllBytes(path, ms.ToArray());
            }
        }

        private static OpenXmlElement WriteBlock(Block block, Dictionary<string, int> ids)
        {
            switch (block)
            {
                case Paragraph p: return WriteParagraph(p, ids);
                case Table t: return WriteTable(t, ids);
                case OtherBlock o: return o.Xml.CloneNode(true);
                default: return new W.Paragraph();
            }
        }

        private static W.Paragraph WriteParagraph(Paragraph para, Dictionary<string, int> ids)
        {
            var p = new W.Paragraph();
            ParagraphFormat f = para.ParagraphFormat;
            var pPr = (W.ParagraphProperties)f.Xml?.CloneNode(true) ?? new W.ParagraphProperties();
            if (f.AlignmentValue != null)
                pPr.Justification = new W.Justification { Val = f.Alignment == HorizontalAlignment.Center ? W.JustificationValues.Center
                    : f.Alignment == HorizontalAlignment.Right ? W.JustificationValues.Right : f.Alignment == HorizontalAlignment.Justify ? W.JustificationValues.Both : W.JustificationValues.Left };
            if (f.SpaceBeforeValue != null || f.SpaceAfterValue != null)
            {
                W.SpacingBetweenLines sp = pPr.SpacingBetweenLines ?? (pPr.SpacingBetweenLines = new W.SpacingBetweenLines());
                if (f.SpaceBeforeValue != null) sp.Before = ToTwips(f.SpaceBefore);
                if (f.SpaceAfterValue != null) sp.After = ToTwips(f.SpaceAfter);
            }
            if (pPr.HasChildren) p.Append(pPr);
            foreach (Inline inline in para.Inlines) WriteInline(p, inline, ids);
            return p;
        }

        private static void WriteInline(OpenXmlElement p, Inline inline, Dictionary<string, int> ids)
        {
            switch (inline)
            {
                case Run r:
                    p.Append(new W.Run(WriteFormat(r.CharacterFormat), new W.Text(r.Text ?? "") { Space = SpaceProcessingModeValues.Preserve }));
                    break;
                case SpecialCharacter sc:
                    OpenXmlElement mark = sc.CharacterType == SpecialCharacterType.Tab ? new W.TabChar()
                        : sc.CharacterType == SpecialCharacterType.PageBreak ? new W.Break { Type = W.BreakValues.Page }
                        : sc.CharacterType == SpecialCharacterType.ColumnBreak ? new W.Break { Type = W.BreakValues.Column } : (OpenXmlElement)new W.Break();
                    p.Append(new W.Run(WriteFormat(sc.CharacterFormat), mark));
                    break;
                case BookmarkStart bs:
                    if (!ids.ContainsKey(bs.Name ?? "")) ids[bs.Name ?? ""] = ids.Count;
                    p.Append(new W.BookmarkStart { Name = bs.Name, Id = ids[bs.Name ?? ""].ToString(CultureInfo.InvariantCulture) });
                    break;
                case BookmarkEnd be:
                    if (!ids.ContainsKey(be.Name ?? "")) ids[be.Name ?? ""] = ids.Count;
                    p.Append(new W.BookmarkEnd { Id = ids[be.Name ?? ""].ToString(CultureInfo.InvariantCulture) });
                    break;
                case Field fd:
                    p.Append(new W.Run(WriteFormat(fd.InstructionFormat), new W.FieldChar { FieldCharType = W.FieldCharValues.Begin }));
                    p.Append(new W.Run(WriteFormat(fd.InstructionFormat), new W.FieldCode(fd.Instruction) { Space = SpaceProcessingModeValues.Preserve }));
                    p.Append(new W.Run(WriteFormat(fd.InstructionFormat), new W.FieldChar { FieldCharType = W.FieldCharValues.Separate }));
                    foreach (Inline r in fd.Result) WriteInline(p, r, ids);
                    p.Append(new W.Run(WriteFormat(fd.InstructionFormat), new W.FieldChar { FieldCharType = W.FieldCharValues.End }));
                    break;
                case OtherInline o:
                    p.Append(o.Xml.CloneNode(true));
                    break;
            }
        }

        private static W.RunProperties WriteFormat(CharacterFormat f)
        {
            var rPr = (W.RunProperties)f.Xml?.CloneNode(true) ?? new W.RunProperties();
            if (f.FontNameValue != null) rPr.RunFonts = new W.RunFonts { Ascii = f.FontNameValue, HighAnsi = f.FontNameValue, ComplexScript = f.FontNameValue };
            if (f.BoldValue != null) rPr.Bold = new W.Bold { Val = f.Bold };
            if (f.ItalicValue != null) rPr.Italic = new W.Italic { Val = f.Italic };
            if (f.StrikethroughValue != null) rPr.Strike = new W.Strike { Val = f.Strikethrough };
            if (f.FontColorValue != null) rPr.Color = new W.Color { Val = f.FontColor.Hex };
            if (f.SizeValue != null)
            {
                string halfPoints = ((int)Math.Round(f.Size * 2)).ToString(CultureInfo.InvariantCulture);
                rPr.FontSize = new W.FontSize { Val = halfPoints };
                rPr.FontSizeComplexScript = new W.FontSizeComplexScript { Val = halfPoints };
            }
            if (f.UnderlineValue != null)
            {
                W.UnderlineValues u = f.UnderlineStyle == UnderlineType.None ? W.UnderlineValues.None : f.UnderlineStyle == UnderlineType.Double ? W.UnderlineValues.Double
                    : f.UnderlineStyle == UnderlineType.Dotted ? W.UnderlineValues.Dotted : f.UnderlineStyle == UnderlineType.Dashed ? W.UnderlineValues.Dash
                    : f.UnderlineStyle == UnderlineType.Wavy ? W.UnderlineValues.Wave : f.UnderlineStyle == UnderlineType.Thick ? W.UnderlineValues.Thick : W.UnderlineValues.Single;
                rPr.Underline = new W.Underline { Val = u };
                if (f.UnderlineColorValue != null) rPr.Underline.Color = f.UnderlineColor.Hex;
            }
            return rPr;
        }

        private static W.Table WriteTable(Table table, Dictionary<string, int> ids)
        {
            var t = new W.Table();
            var tblPr = (W.TableProperties)table.Xml?.CloneNode(true) ?? new W.TableProperties(
                new W.TableBorders(new W.TopBorder { Val = W.BorderValues.Single, Size = 4 }, new W.LeftBorder { Val = W.BorderValues.Single, Size = 4 },
                                   new W.BottomBorder { Val = W.BorderValues.Single, Size = 4 }, new W.RightBorder { Val = W.BorderValues.Single, Size = 4 },
                                   new W.InsideHorizontalBorder { Val = W.BorderValues.Single, Size = 4 }, new W.InsideVerticalBorder { Val = W.BorderValues.Single, Size = 4 }));
            if (!table.TableFormat.AutomaticallyResizeToFitContents) tblPr.TableLayout = new W.TableLayout { Type = W.TableLayoutValues.Fixed };
            t.Append(tblPr);
            int gridCount = Math.Max(table.Columns.Count, table.Rows.Select(r => r.Cells.Sum(c => Math.Max(1, c.ColumnSpan))).DefaultIfEmpty(0).Max());
            var grid = new W.TableGrid();
            for (int c = 0; c < gridCount; c++)
                grid.Append(new W.GridColumn { Width = c < table.Columns.Count ? ToTwips(table.Columns[c].PreferredWidth) : ToTwips(72) });
            t.Append(grid);
            var spans = new Dictionary<int, (int rowsLeft, TableCell cell)>();   // grid column -> rows still covered by a row span
            foreach (TableRow row in table.Rows)
            {
                var tr = new W.TableRow();
                var trPr = (W.TableRowProperties)row.Xml?.CloneNode(true) ?? new W.TableRowProperties();
                if (row.RowFormat.Height != null)
                {
                    trPr.RemoveAllChildren<W.TableRowHeight>();
                    TableRowHeight h = row.RowFormat.Height;
                    trPr.Append(new W.TableRowHeight { Val = (UInt32Value)(uint)Math.Max(0, Math.Round(h.Value * 20)),
                        HeightType = h.HeightRule == TableRowHeightRule.Exact ? W.HeightRuleValues.Exact : h.HeightRule == TableRowHeightRule.AtLeast ? W.HeightRuleValues.AtLeast : W.HeightRuleValues.Auto });
                }
                if (trPr.HasChildren) tr.Append(trPr);
                int gridCol = 0;
                void FillCovered()
                {
                    while (spans.TryGetValue(gridCol, out var s))
                    {
                        tr.Append(new W.TableCell(new W.TableCellProperties(new W.GridSpan { Val = Math.Max(1, s.cell.ColumnSpan) }, new W.VerticalMerge()), new W.Paragraph()));
                        if (s.rowsLeft <= 1) spans.Remove(gridCol); else spans[gridCol] = (s.rowsLeft - 1, s.cell);
                        gridCol += Math.Max(1, s.cell.ColumnSpan);
                    }
                }
                foreach (TableCell cell in row.Cells)
                {
                    FillCovered();
                    tr.Append(WriteCell(cell, ids));
                    if (cell.RowSpan > 1) spans[gridCol] = (cell.RowSpan - 1, cell);
                    gridCol += Math.Max(1, cell.ColumnSpan);
                }
                FillCovered();
                t.Append(tr);
            }
            return t;
        }

        private static W.TableCell WriteCell(TableCell cell, Dictionary<string, int> ids)
        {
            TableCellFormat f = cell.CellFormat;
            var tcPr = (W.TableCellProperties)f.Xml?.CloneNode(true) ?? new W.TableCellProperties();
            tcPr.GridSpan = cell.ColumnSpan > 1 ? new W.GridSpan { Val = cell.ColumnSpan } : null;
            tcPr.VerticalMerge = cell.RowSpan > 1 ? new W.VerticalMerge { Val = W.MergedCellValues.Restart } : null;
            if (!f.BackgroundColor.IsEmpty) tcPr.Shading = new W.Shading { Val = W.ShadingPatternValues.Clear, Color = "auto", Fill = f.BackgroundColor.Hex };
            tcPr.TableCellVerticalAlignment = new W.TableCellVerticalAlignment { Val = f.VerticalAlignment == VerticalAlignment.Center ? W.TableVerticalAlignmentValues.Center
                : f.VerticalAlignment == VerticalAlignment.Bottom ? W.TableVerticalAlignmentValues.Bottom : W.TableVerticalAlignmentValues.Top };
            tcPr.TextDirection = f.TextDirection == TableCellTextDirection.LeftToRight ? null : new W.TextDirection { Val = f.TextDirection == TableCellTextDirection.BottomToTop
                ? W.TextDirectionValues.BottomToTopLeftToRight : W.TextDirectionValues.TopToBottomRightToLeft };
            tcPr.NoWrap = f.WrapText ? null : new W.NoWrap();
            tcPr.TableCellFitText = f.FitText ? new W.TableCellFitText() : null;
            if (f.Borders.Any)
            {
                T B<T>(SingleBorderType type) where T : W.BorderType, new()
                {
                    Border b = f.Borders[type];
                    return new T { Val = BorderMap[b.Style], Color = b.Color.IsEmpty ? "auto" : b.Color.Hex, Size = (UInt32Value)(uint)Math.Round(b.Width * 8), Space = 0 };
                }
                tcPr.TableCellBorders = new W.TableCellBorders(B<W.TopBorder>(SingleBorderType.Top), B<W.LeftBorder>(SingleBorderType.Left), B<W.BottomBorder>(SingleBorderType.Bottom),
                    B<W.RightBorder>(SingleBorderType.Right), B<W.TopLeftToBottomRightCellBorder>(SingleBorderType.DiagonalDown), B<W.TopRightToBottomLeftCellBorder>(SingleBorderType.DiagonalUp));
            }
            else if (f.Xml == null) tcPr.TableCellBorders = null;
            var tc = new W.TableCell(tcPr);
            foreach (Block b in cell.Blocks) tc.Append(WriteBlock(b, ids));
            if (!cell.Blocks.OfType<Block>().Any(b => b is Paragraph || b is Table)) tc.Append(new W.Paragraph());
            return tc;
        }
    }
}
