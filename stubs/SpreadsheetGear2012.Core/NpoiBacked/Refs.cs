// Stands in for SpreadsheetGear: cell addresses, A1/R1C1 formula text, reference shifting and localized number formats.
using System;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace SpreadsheetGear.NpoiBacked
{
    // One cell reference inside a formula: a cell, or one end of a whole-row/whole-column range.
    internal sealed class RefToken
    {
        public string Sheet;
        public bool HasRow, HasCol, RowAbs, ColAbs, InRange;
        public int Row, Col;
    }

    internal static class Refs
    {
        public static string ColumnName(int col)
        {
            var sb = new StringBuilder();
            col++;
            while (col > 0)
            {
                int m = (col - 1) % 26;
                sb.Insert(0, (char)('A' + m));
                col = (col - 1) / 26;
            }
            return sb.ToString();
        }

        public static int ColumnIndex(string letters)
        {
            int c = 0;
            foreach (char ch in letters.ToUpperInvariant()) c = c * 26 + (ch - 'A' + 1);
            return c - 1;
        }

        public static string CellA1(int row, int col, bool rowAbs = false, bool colAbs = false)
            => (colAbs ? "$" : "") + ColumnName(col) + (rowAbs ? "$" : "") + (row + 1).ToString(CultureInfo.InvariantCulture);

        public static string QuoteSheet(string name)
            => Regex.IsMatch(name, @"^[A-Za-z_][A-Za-z0-9_.]*$") && !Regex.IsMatch(name, @"^[A-Za-z]{1,3}\d+$") ? name : "'" + name.Replace("'", "''") + "'";

        private static readonly Regex AreaRx = new Regex(
            @"^(?:(?:'(?<sheet>(?:[^']|'')+)'|(?<sheet>[^!:'\[\]]+))!)?(?:(?<c1>\$?[A-Za-z]{1,3})?(?<r1>\$?\d+)?)(?::(?<c2>\$?[A-Za-z]{1,3})?(?<r2>\$?\d+)?)?$",
            RegexOptions.Compiled);

        // Parses "A1", "$A$1:$B$2", "A:C", "3:5", "Sheet1!A1", "'My sheet'!A1:B2". Rows and columns are 0-based.
        public static bool TryParseArea(string text, int maxRow, int maxCol, out string sheet, out int r1, out int c1, out int r2, out int c2)
        {
            sheet = null; r1 = c1 = r2 = c2 = 0;
            if (string.IsNullOrWhiteSpace(text)) return false;
            text = text.Trim();
            if (text.StartsWith("=")) text = text.Substring(1).Trim();
            var m = AreaRx.Match(text);
            if (!m.Success) return false;
            if (m.Groups["sheet"].Success) sheet = m.Groups["sheet"].Value.Replace("''", "'");
            string sc1 = m.Groups["c1"].Value.Replace("$", ""), sr1 = m.Groups["r1"].Value.Replace("$", "");
            string sc2 = m.Groups["c2"].Value.Replace("$", ""), sr2 = m.Groups["r2"].Value.Replace("$", "");
            bool second = text.Contains(":");
            if (sc1 == "" && sr1 == "") return false;
            if (!second) { sc2 = sc1; sr2 = sr1; if (sc1 == "" || sr1 == "") return false; }
            if ((sc1 == "") != (sc2 == "") || (sr1 == "") != (sr2 == "")) return false;
            c1 = sc1 == "" ? 0 : ColumnIndex(sc1);
            c2 = sc2 == "" ? maxCol : ColumnIndex(sc2);
            r1 = sr1 == "" ? 0 : int.Parse(sr1, CultureInfo.InvariantCulture) - 1;
            r2 = sr2 == "" ? maxRow : int.Parse(sr2, CultureInfo.InvariantCulture) - 1;
            if (r1 > r2) { var t = r1; r1 = r2; r2 = t; }
            if (c1 > c2) { var t = c1; c1 = c2; c2 = t; }
            return r1 >= 0 && c1 >= 0 && r2 <= maxRow && c2 <= maxCol;
        }

        private static readonly Regex CellWord = new Regex(@"^(\$?)([A-Za-z]{1,3})(\$?)(\d{1,7})$", RegexOptions.Compiled);
        private static readonly Regex ColWord = new Regex(@"^(\$?)([A-Za-z]{1,3})$", RegexOptions.Compiled);
        private static readonly Regex RowWord = new Regex(@"^(\$?)(\d{1,7})$", RegexOptions.Compiled);

        private static bool IsWordChar(char ch) => char.IsLetterOrDigit(ch) || ch == '_' || ch == '.' || ch == '$' || ch == '\\';

        private static RefToken ParseWord(string w, bool rangeContext, string sheet)
        {
            var m = CellWord.Match(w);
            if (m.Success)
            {
                int col = ColumnIndex(m.Groups[2].Value);
                if (col > 16383) return null;
                return new RefToken { Sheet = sheet, HasRow = true, HasCol = true, ColAbs = m.Groups[1].Value == "$", RowAbs = m.Groups[3].Value == "$", Col = col, Row = int.Parse(m.Groups[4].Value, CultureInfo.InvariantCulture) - 1 };
            }
            if (!rangeContext) return null;
            m = ColWord.Match(w);
            if (m.Success) return new RefToken { Sheet = sheet, HasCol = true, ColAbs = m.Groups[1].Value == "$", Col = ColumnIndex(m.Groups[2].Value) };
            m = RowWord.Match(w);
            if (m.Success) return new RefToken { Sheet = sheet, HasRow = true, RowAbs = m.Groups[1].Value == "$", Row = int.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture) - 1 };
            return null;
        }

        public static string Render(RefToken t)
            => (t.HasCol ? (t.ColAbs ? "$" : "") + ColumnName(t.Col) : "") + (t.HasRow ? (t.RowAbs ? "$" : "") + (t.Row + 1).ToString(CultureInfo.InvariantCulture) : "");

        // Rewrites every A1 reference of a formula; the callback changes the token in place and returns false for #REF!.
        public static string TransformA1(string formula, Func<RefToken, bool> change)
            => TransformA1Text(formula, t => change(t) ? Render(t) : null);

        // Rewrites every A1 reference of a formula with the text the callback gives (null gives #REF!).
        public static string TransformA1Text(string formula, Func<RefToken, string> change)
        {
            if (string.IsNullOrEmpty(formula)) return formula;
            var sb = new StringBuilder();
            int i = 0, n = formula.Length;
            string carrySheet = null;
            while (i < n)
            {
                char ch = formula[i];
                if (ch == '"')
                {
                    int j = i + 1;
                    while (j < n) { if (formula[j] == '"') { if (j + 1 < n && formula[j + 1] == '"') j += 2; else break; } else j++; }
                    sb.Append(formula, i, Math.Min(j + 1, n) - i);
                    i = j + 1; carrySheet = null;
                    continue;
                }
                string sheet = null;
                int start = i;
                if (ch == '\'' || ch == '[')
                {
                    int j = i;
                    if (ch == '[') { j = formula.IndexOf(']', i); if (j < 0) { sb.Append(formula, i, n - i); break; } j++; }
                    if (j < n && formula[j] == '\'')
                    {
                        j++;
                        while (j < n) { if (formula[j] == '\'') { if (j + 1 < n && formula[j + 1] == '\'') j += 2; else break; } else j++; }
                        if (j + 1 < n && formula[j + 1] == '!') { sheet = formula.Substring(start, j + 1 - start); i = j + 2; }
                        else { sb.Append(formula, start, Math.Min(j + 1, n) - start); i = j + 1; continue; }
                    }
                    else
                    {
                        int k = j;
                        while (k < n && IsWordChar(formula[k])) k++;
                        if (k < n && formula[k] == '!') { sheet = formula.Substring(start, k + 1 - start); i = k + 1; }
                        else { sb.Append(formula, start, j - start); i = j; continue; }
                    }
                }
                if (i < n && IsWordChar(formula[i]) && (start > 0 && sheet == null ? !IsWordChar(formula[start - 1]) : true))
                {
                    int k = i;
                    while (k < n && IsWordChar(formula[k])) k++;
                    string word = formula.Substring(i, k - i);
                    if (sheet == null && k < n && formula[k] == '!')
                    {
                        // unquoted sheet qualifier
                        sheet = word + "!";
                        i = k + 1;
                        k = i;
                        while (k < n && IsWordChar(formula[k])) k++;
                        word = formula.Substring(i, k - i);
                    }
                    bool prevColon = start > 0 && formula[start - 1] == ':';
                    bool nextColon = k < n && formula[k] == ':';
                    bool nextParen = k < n && formula[k] == '(';
                    string sheetName = sheet != null ? sheet.Substring(0, sheet.Length - 1) : (prevColon ? carrySheet : null);
                    var tok = nextParen ? null : ParseWord(word, prevColon || nextColon, sheetName);
                    if (tok != null && (tok.HasRow && tok.HasCol || prevColon || nextColon))
                    {
                        tok.InRange = prevColon || nextColon;
                        if (sheet != null) sb.Append(sheet);
                        sb.Append(change(tok) ?? "#REF!");
                        carrySheet = sheetName;
                    }
                    else
                    {
                        if (sheet != null) sb.Append(sheet);
                        sb.Append(word);
                        carrySheet = null;
                    }
                    i = k;
                    continue;
                }
                if (sheet != null) { sb.Append(sheet); continue; }
                sb.Append(ch);
                if (ch != ':') carrySheet = null;
                i++;
            }
            return sb.ToString();
        }

        // Shifts the relative parts of every reference, as a copy from one cell to another does.
        public static string ShiftRelative(string formula, int dRow, int dCol, int maxRow, int maxCol)
        {
            if (dRow == 0 && dCol == 0) return formula;
            return TransformA1(formula, t =>
            {
                if (t.HasRow && !t.RowAbs) { t.Row += dRow; if (t.Row < 0 || t.Row > maxRow) return false; }
                if (t.HasCol && !t.ColAbs) { t.Col += dCol; if (t.Col < 0 || t.Col > maxCol) return false; }
                return true;
            });
        }

        public static string A1ToR1C1(string formula, int row, int col)
        {
            return TransformA1Text(formula, t =>
            {
                string r = !t.HasRow ? "" : t.RowAbs ? "R" + (t.Row + 1) : (t.Row == row ? "R" : "R[" + (t.Row - row) + "]");
                string c = !t.HasCol ? "" : t.ColAbs ? "C" + (t.Col + 1) : (t.Col == col ? "C" : "C[" + (t.Col - col) + "]");
                return r + c;
            });
        }

        private static readonly Regex R1C1Rx = new Regex(@"(?<![A-Za-z0-9_.\]])R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![A-Za-z0-9_(\[])", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        public static string R1C1ToA1(string formula, int row, int col)
        {
            var sb = new StringBuilder();
            foreach (var (text, isString) in SplitStrings(formula))
            {
                if (isString) { sb.Append(text); continue; }
                sb.Append(R1C1Rx.Replace(text, m =>
                {
                    var t = new RefToken { HasRow = true, HasCol = true };
                    ParsePart(m.Groups[1].Value, row, out t.Row, out t.RowAbs);
                    ParsePart(m.Groups[2].Value, col, out t.Col, out t.ColAbs);
                    if (t.Row < 0 || t.Col < 0) return "#REF!";
                    return Render(t);
                }));
            }
            return sb.ToString();
        }

        private static void ParsePart(string p, int basis, out int value, out bool abs)
        {
            if (p == "") { value = basis; abs = false; }
            else if (p.StartsWith("[")) { value = basis + int.Parse(p.Trim('[', ']'), CultureInfo.InvariantCulture); abs = false; }
            else { value = int.Parse(p, CultureInfo.InvariantCulture) - 1; abs = true; }
        }

        private static System.Collections.Generic.IEnumerable<(string, bool)> SplitStrings(string f)
        {
            int i = 0;
            while (i < f.Length)
            {
                int q = f.IndexOf('"', i);
                if (q < 0) { yield return (f.Substring(i), false); yield break; }
                if (q > i) yield return (f.Substring(i, q - i), false);
                int j = q + 1;
                while (j < f.Length) { if (f[j] == '"') { if (j + 1 < f.Length && f[j + 1] == '"') j += 2; else break; } else j++; }
                yield return (f.Substring(q, Math.Min(j + 1, f.Length) - q), true);
                i = j + 1;
            }
        }

        // Formulas are written and read with the workbook set's list and decimal separators; files keep them invariant.
        public static string LocalizeFormula(string f, CultureInfo culture) => SwapFormula(f, ",", ".", culture.TextInfo.ListSeparator, culture.NumberFormat.NumberDecimalSeparator);
        public static string DelocalizeFormula(string f, CultureInfo culture) => SwapFormula(f, culture.TextInfo.ListSeparator, culture.NumberFormat.NumberDecimalSeparator, ",", ".");

        private static string SwapFormula(string f, string fromList, string fromDec, string toList, string toDec)
        {
            if (string.IsNullOrEmpty(f) || fromList == toList && fromDec == toDec || fromList.Length != 1 || fromDec.Length != 1) return f;
            var sb = new StringBuilder();
            char quote = '\0';
            for (int i = 0; i < f.Length; i++)
            {
                char ch = f[i];
                if (quote != '\0') { if (ch == quote) quote = '\0'; sb.Append(ch); continue; }
                if (ch == '"' || ch == '\'') { quote = ch; sb.Append(ch); continue; }
                bool betweenDigits = i > 0 && char.IsDigit(f[i - 1]) && i + 1 < f.Length && char.IsDigit(f[i + 1]);
                if (ch == fromDec[0] && betweenDigits && !(i > 1 && char.IsLetter(f[i - 2]) && fromDec == toList)) sb.Append(toDec);
                else if (ch == fromList[0]) sb.Append(toList);
                else sb.Append(ch);
            }
            return sb.ToString();
        }

        // Number formats are written and read in the workbook set's culture; files keep them invariant.
        public static string LocalizeFormat(string fmt, CultureInfo culture) => SwapSeparators(fmt, ".", ",", culture.NumberFormat.NumberDecimalSeparator, culture.NumberFormat.NumberGroupSeparator);
        public static string DelocalizeFormat(string fmt, CultureInfo culture) => SwapSeparators(fmt, culture.NumberFormat.NumberDecimalSeparator, culture.NumberFormat.NumberGroupSeparator, ".", ",");

        private static string SwapSeparators(string fmt, string fromDec, string fromGroup, string toDec, string toGroup)
        {
            if (string.IsNullOrEmpty(fmt) || (fromDec == toDec && fromGroup == toGroup)) return fmt;
            var sb = new StringBuilder();
            bool quoted = false, bracket = false;
            for (int i = 0; i < fmt.Length; i++)
            {
                char ch = fmt[i];
                if (ch == '"') quoted = !quoted;
                else if (!quoted && ch == '[') bracket = true;
                else if (!quoted && ch == ']') bracket = false;
                if (!quoted && !bracket && ch == '\\' && i + 1 < fmt.Length) { sb.Append(ch).Append(fmt[i + 1]); i++; continue; }
                if (!quoted && !bracket)
                {
                    string s = ch.ToString();
                    bool groupLike = s == fromGroup || (fromGroup == "\u00A0" || fromGroup == "\u202F") && ch == ' ';
                    bool numeric = i > 0 && "#0?".IndexOf(fmt[i - 1]) >= 0 || i + 1 < fmt.Length && "#0?".IndexOf(fmt[i + 1]) >= 0;
                    if (s == fromDec && numeric) { sb.Append(toDec); continue; }
                    if (groupLike && (i > 0 && "#0?".IndexOf(fmt[i - 1]) >= 0 && (i + 1 == fmt.Length || "#0?".IndexOf(fmt[i + 1]) >= 0 || i + 1 < fmt.Length && fmt[i + 1] == ';' || i + 1 < fmt.Length && (fmt[i + 1] == ' ' || fmt[i + 1] == '"' || fmt[i + 1] == '_')))) { sb.Append(toGroup); continue; }
                }
                sb.Append(ch);
            }
            return sb.ToString();
        }
    }
}
