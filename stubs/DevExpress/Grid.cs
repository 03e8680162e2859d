// Stand-in for the DevExpress WPF grid. Not the real product: columns, current cell and row,
// layout save and restore, and the export to xlsx (ClosedXML) work on the grid's own data; nothing draws.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows.Controls;
using ClosedXML.Excel;

namespace DevExpress.Xpf.Grid
{
    public enum FilterPopupMode { Default, CheckedList }

    public class GridColumn
    {
        public string FieldName { get; set; }
        public object Header { get; set; }
        public bool TabStop { get; set; } = true;
        public bool ReadOnly { get; set; }
        public bool Visible { get; set; } = true;
        public double Width { get; set; } = double.NaN;
        public FilterPopupMode FilterPopupMode { get; set; }
    }

    public class GridControl : Control
    {
        TableView view;

        public TableView View
        {
            get => view;
            set { view = value; if (value != null) value.Grid = this; }
        }

        public ObservableCollection<GridColumn> Columns { get; } = new ObservableCollection<GridColumn>();
        public object ItemsSource { get; set; }
        public GridColumn CurrentColumn { get; set; }

        /// <summary>Selects all rows; nothing is drawn here, so there is no selection to show.</summary>
        public void SelectAll() { }

        internal object[] Rows() => (ItemsSource as IEnumerable)?.Cast<object>().ToArray() ?? new object[0];

        /// <summary>One line a column, in column order: field name, visibility and width.</summary>
        public void SaveLayoutToStream(Stream stream)
        {
            var w = new StreamWriter(stream);
            foreach (var c in Columns)
                w.WriteLine(string.Join("|", c.FieldName, c.Visible, c.Width.ToString(System.Globalization.CultureInfo.InvariantCulture)));
            w.Flush();
        }

        /// <summary>Puts the named columns in the saved order with their visibility and width; others keep their place after them.</summary>
        public void RestoreLayoutFromStream(Stream stream)
        {
            int index = 0;
            foreach (var line in new StreamReader(stream).ReadToEnd().Split('\n', StringSplitOptions.RemoveEmptyEntries))
            {
                var parts = line.TrimEnd('\r').Split('|');
                var column = Columns.FirstOrDefault(c => c.FieldName == parts[0]);
                if (column == null) continue;
                column.Visible = bool.Parse(parts[1]);
                column.Width = double.Parse(parts[2], System.Globalization.CultureInfo.InvariantCulture);
                Columns.Move(Columns.IndexOf(column), index++);
            }
        }
    }

    public class TableView
    {
        public GridControl Grid { get; internal set; }
        public bool AutoWidth { get; set; }
        public int FocusedRowHandle { get; set; }
        public Control SearchControl { get; set; }

        /// <summary>Moves to the next visible column of the row; stays on the last one.</summary>
        public void MoveNextCell()
        {
            var visibles = Grid.Columns.Where(c => c.Visible).ToList();
            int next = visibles.IndexOf(Grid.CurrentColumn) + 1;
            if (next < visibles.Count) Grid.CurrentColumn = visibles[next];
        }

        public void MoveNextRow()
        {
            if (FocusedRowHandle < Grid.Rows().Length - 1) FocusedRowHandle++;
        }

        /// <summary>Cells hold their values as they are set, so there is nothing pending.</summary>
        public void CommitEditing() { }

        /// <summary>A sheet with the visible columns' headers and one row per item.</summary>
        public void ExportToXlsx(Stream stream)
        {
            var columns = Grid.Columns.Where(c => c.Visible).ToList();
            using var book = new XLWorkbook();
            var sheet = book.AddWorksheet("Sheet1");
            for (int c = 0; c < columns.Count; c++)
                sheet.Cell(1, c + 1).Value = Convert.ToString(columns[c].Header ?? columns[c].FieldName);
            var rows = Grid.Rows();
            for (int r = 0; r < rows.Length; r++)
                for (int c = 0; c < columns.Count; c++)
                    sheet.Cell(r + 2, c + 1).Value = XLCellValue.FromObject(rows[r].GetType().GetProperty(columns[c].FieldName)?.GetValue(rows[r]));
            book.SaveAs(stream);
        }
    }

    public class GridRowValidationEventArgs : EventArgs
    {
        public GridRowValidationEventArgs(int rowHandle) { RowHandle = rowHandle; }
        public int RowHandle { get; }
        public bool IsValid { get; set; } = true;
        public object ErrorContent { get; private set; }

        public void SetError(object errorContent)
        {
            ErrorContent = errorContent;
            IsValid = false;
        }
    }
}
