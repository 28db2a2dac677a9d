// Stands in for SpreadsheetGear.Commands: range commands run on the workbook, recorded so that they can be undone and redone.
using System.Collections.Generic;
using SpreadsheetGear.NpoiBacked;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SpreadsheetGear2012.Windows.Forms")]

namespace SpreadsheetGear.Commands
{
    public abstract class Command
    {
        internal abstract IRange Target { get; }
        internal abstract bool Run(CommandManager manager);
    }

    public abstract class CommandRange : Command
    {
        protected CommandRange(IRange range)
        {
            Range = range;
        }

        public IRange Range { get; }
        internal override IRange Target => Range;

        public class Insert : CommandRange
        {
            public Insert(IRange range) : base(range) { }
            internal override bool Run(CommandManager manager) { Range.Insert(); return true; }
        }

        public class Delete : CommandRange
        {
            public Delete(IRange range) : base(range) { }
            internal override bool Run(CommandManager manager) { Range.Delete(); return true; }
        }

        public class Copy : CommandRange
        {
            public Copy(IRange range) : base(range) { }
            internal override bool Run(CommandManager manager) { manager.Clipboard = Range; manager.ClipboardIsCut = false; return true; }
        }

        public class Cut : CommandRange
        {
            public Cut(IRange range) : base(range) { }
            internal override bool Run(CommandManager manager) { manager.Clipboard = Range; manager.ClipboardIsCut = true; return true; }
        }

        // Pastes what was copied or cut; a cut moves the cells (their formulas keep pointing where they pointed).
        public class Paste : CommandRange
        {
            public Paste(IRange range) : base(range) { }

            internal override bool Run(CommandManager manager)
            {
                var source = manager.Clipboard;
                if (source == null) return false;
                if (manager.ClipboardIsCut)
                {
                    var s = (NpoiBacked.CellRange)source;
                    var d = (NpoiBacked.CellRange)Range;
                    source.Copy(Range, PasteType.Formats, PasteOperation.None, false, false);
                    MoveFormulas(s, d);
                    if (!source.Equals(Range)) s.Clear();
                    FollowMove(s, d);
                    manager.Clipboard = null;
                    return true;
                }
                source.Copy(Range, PasteType.All, PasteOperation.None, false, false);
                return true;
            }

            // Formulas elsewhere, and names, that point at a moved cell point at its new place.
            private static void FollowMove(NpoiBacked.CellRange s, NpoiBacked.CellRange d)
            {
                int dr = d.R1 - s.R1, dc = d.C1 - s.C1;
                var book = s.Ws.Book;
                bool Inside(RefToken t, NpoiBacked.Worksheet ws)
                {
                    var target = t.Sheet == null ? ws : book.SheetByName(t.Sheet.Trim('\''));
                    return target == s.Ws && t.HasRow && t.HasCol && t.Row >= s.R1 && t.Row <= s.R2 && t.Col >= s.C1 && t.Col <= s.C2;
                }
                foreach (var ws in book.SheetList)
                    foreach (NPOI.SS.UserModel.IRow row in ws.Npoi)
                        foreach (var cell in row.Cells)
                        {
                            if (cell.CellType != NPOI.SS.UserModel.CellType.Formula) continue;
                            if (ws == d.Ws && cell.RowIndex >= d.R1 && cell.RowIndex <= d.R2 && cell.ColumnIndex >= d.C1 && cell.ColumnIndex <= d.C2) continue;
                            bool changed = false;
                            string f = Refs.TransformA1(cell.CellFormula, t =>
                            {
                                if (!t.InRange && Inside(t, ws)) { t.Row += dr; t.Col += dc; changed = true; }
                                return true;
                            });
                            if (changed) try { ws.SetFormulaRaw(cell, f); } catch (System.Exception) { }
                        }
                foreach (var n in book.Npoi.GetAllNames())
                {
                    if (n.IsFunctionName || n.RefersToFormula == null) continue;
                    if (!Refs.TryParseArea(n.RefersToFormula, book.MaxRow, book.MaxCol, out var sheet, out var r1, out var c1, out var r2, out var c2)) continue;
                    if (sheet == null || book.SheetByName(sheet) != s.Ws || r1 < s.R1 || r2 > s.R2 || c1 < s.C1 || c2 > s.C2) continue;
                    n.RefersToFormula = Refs.QuoteSheet(sheet) + "!" + new NpoiBacked.CellRange(d.Ws, r1 + dr, c1 + dc, r2 + dr, c2 + dc).Address;
                }
            }

            private static void MoveFormulas(NpoiBacked.CellRange s, NpoiBacked.CellRange d)
            {
                var snap = new List<(int r, int c, CellSnapshot v)>();
                foreach (var cell in s.ExistingCells()) snap.Add((cell.RowIndex, cell.ColumnIndex, CellSnapshot.Take(s.Ws, cell.RowIndex, cell.ColumnIndex)));
                int dr = d.R1 - s.R1, dc = d.C1 - s.C1;
                foreach (var x in snap)
                {
                    int r = x.r + dr, c = x.c + dc;
                    if (x.v.Formula != null)
                    {
                        string f = Refs.TransformA1(x.v.Formula, t =>
                        {
                            if (t.Sheet != null) return true;
                            bool inside = (!t.HasRow || t.Row >= s.R1 && t.Row <= s.R2) && (!t.HasCol || t.Col >= s.C1 && t.Col <= s.C2);
                            if (inside) { if (t.HasRow) t.Row += dr; if (t.HasCol) t.Col += dc; }
                            return true;
                        });
                        try { d.Ws.SetFormulaRaw(d.Ws.GetOrCreateCell(r, c), f); } catch (System.Exception) { x.v.WriteValue(d.Ws, r, c); }
                    }
                    else x.v.WriteValue(d.Ws, r, c);
                }
            }
        }
    }

    // Runs commands; before each it keeps the workbook's content so that Undo can bring it back.
    public class CommandManager
    {
        private readonly Stack<(Workbook book, byte[] data)> undo = new Stack<(Workbook, byte[])>();
        private readonly Stack<(Workbook book, byte[] data)> redo = new Stack<(Workbook, byte[])>();
        internal IRange Clipboard;
        internal bool ClipboardIsCut;

        public bool CanUndo => undo.Count > 0;
        public bool CanRedo => redo.Count > 0;

        // Undo steps are kept only while a user can ask for them (the view is on screen); code that runs
        // commands through a hidden view does not pay for copies of the workbook.
        internal System.Func<bool> Recording = () => true;

        public bool Execute(Command command)
        {
            var book = (Workbook)command.Target.Worksheet.Workbook;
            var before = Recording() ? book.Snapshot() : null;
            bool done;
            try { done = command.Run(this); }
            catch (System.Exception) { done = false; }
            if (done && before != null)
            {
                undo.Push((book, before));
                redo.Clear();
            }
            return done;
        }

        // Records the state of a workbook before a change made elsewhere (as a cell edit in the view).
        public void Record(IWorkbook workbook)
        {
            if (!(workbook is Workbook book) || !Recording()) return;
            undo.Push((book, book.Snapshot()));
            redo.Clear();
        }

        public void Undo()
        {
            if (undo.Count == 0) return;
            var (book, data) = undo.Pop();
            redo.Push((book, book.Snapshot()));
            book.Restore(data);
        }

        public void Redo()
        {
            if (redo.Count == 0) return;
            var (book, data) = redo.Pop();
            undo.Push((book, book.Snapshot()));
            book.Restore(data);
        }
    }
}
