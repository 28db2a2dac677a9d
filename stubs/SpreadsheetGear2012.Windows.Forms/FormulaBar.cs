// Stands in for SpreadsheetGear.Windows.Forms.FormulaBar: shows the active cell's address and formula, and writes an entry back.
using System;
using System.Windows.Forms;

namespace SpreadsheetGear.Windows.Forms
{
    public class FormulaBar : UserControl
    {
        private readonly Label address = new Label { Dock = DockStyle.Left, Width = 80, TextAlign = System.Drawing.ContentAlignment.MiddleCenter };
        private readonly TextBox entry = new TextBox { Dock = DockStyle.Fill };
        private WorkbookView view;

        public FormulaBar()
        {
            Height = 22;
            Controls.Add(entry);
            Controls.Add(address);
            entry.KeyDown += (s, e) =>
            {
                if (e.KeyCode == Keys.Enter && view != null) { e.Handled = e.SuppressKeyPress = true; view.SetEntry(entry.Text); view.Focus(); }
                else if (e.KeyCode == Keys.Escape && view != null) { e.Handled = e.SuppressKeyPress = true; Show(view); view.Focus(); }
            };
        }

        public WorkbookView WorkbookView
        {
            get => view;
            set { if (value != null) value.FormulaBar = this; }
        }

        internal void Attach(WorkbookView v)
        {
            view = v;
            Show(v);
        }

        internal void Show(WorkbookView v)
        {
            var cell = v.ActiveCell;
            address.Text = cell == null ? "" : cell.GetAddress(false, false, ReferenceStyle.A1, false, null);
            entry.Text = cell == null ? "" : cell.Formula;
        }
    }
}
