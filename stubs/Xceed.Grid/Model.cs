// Stand-in for the Xceed.Grid row/cell/column model (Row, CellRow, DataRow, ColumnManagerRow, GroupByRow,
// Cell, DataCell, Column, their collections, styles): rows hold cells per column, bound rows write to the DataTable.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Xceed.Grid.Editors;
using Xceed.Grid.Viewers;

namespace Xceed.Grid
{
    public enum HorizontalAlignment { Default, Left, Center, Right }
    public enum SortDirection { None, Ascending, Descending }

    public class VisualGridElementStyle
    {
        public Color BackColor { get; set; }
    }

    public class StyleSheet
    {
        public List<VisualGridElementStyle> DataRows { get; } = new List<VisualGridElementStyle>();
    }

    public class RowSelector
    {
        internal Action Changed;
        Color back; bool visible = true;
        public Color BackColor { get => back; set { back = value; Changed?.Invoke(); } }
        public bool Visible { get => visible; set { visible = value; Changed?.Invoke(); } }
    }

    public abstract class Row : System.ComponentModel.ISupportInitialize
    {
        internal GridControl grid;
        bool visible = true; Color back;
        protected Row() { RowSelector.Changed = () => grid?.Changed(true); }
        public RowSelector RowSelector { get; } = new RowSelector();
        public bool Visible { get => visible; set { visible = value; grid?.Changed(true); } }
        public Color BackColor { get => back; set { back = value; grid?.Changed(false); } }
        public virtual int Index => -1;
        public bool IsSelected => grid != null && grid.SelectedRows.Contains(this);
        public void BringIntoView() => grid?.ScrollTo(this);
        public event MouseEventHandler MouseDown;
        public event EventHandler DoubleClick;
        internal void OnMouseDown(MouseEventArgs e) => MouseDown?.Invoke(this, e);
        internal void OnDoubleClick() => DoubleClick?.Invoke(this, EventArgs.Empty);
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class CellRow : Row
    {
        internal readonly Dictionary<Column, Cell> cells = new Dictionary<Column, Cell>();
        internal bool editing;
        public CellRow() { Cells = new CellList(this); }
        public CellList Cells { get; }
        internal Cell GetCell(Column c)
        {
            if (c == null) return null;
            if (!cells.TryGetValue(c, out var cell)) cells[c] = cell = this is DataRow ? new DataCell(this, c) : new Cell(this, c);
            return cell;
        }
        internal virtual object Read(Cell c) => c.stored;
        internal virtual void Write(Cell c, object v) => c.stored = v;
        public virtual void BeginEdit() => editing = true;
        public virtual void EndEdit()
        {
            if (grid?.editCell?.ParentRow == this) grid.editCell.LeaveEdit(true);
            editing = false;
            grid?.Changed(false);
        }
    }

    public class DataRow : CellRow
    {
        internal int index = -1;
        internal System.Data.DataRow source;
        public override int Index => grid == null ? -1 : index;
        static object ToField(object v, System.Data.DataColumn dc) =>
            v == null || (v is string s && s.Length == 0 && dc.DataType != typeof(string)) ? DBNull.Value : v;
        internal override object Read(Cell c)
        {
            var dc = source?.Table.Columns[c.ParentColumn.FieldName ?? ""];
            if (dc == null || source.RowState == System.Data.DataRowState.Deleted) return c.stored;
            var v = source[dc];
            return v is DBNull ? null : v;
        }
        internal override void Write(Cell c, object v)
        {
            var dc = source?.Table.Columns[c.ParentColumn.FieldName ?? ""];
            if (dc == null || source.RowState == System.Data.DataRowState.Deleted) { c.stored = v; return; }
            grid.writing = true;
            try { source[dc] = ToField(v, dc); } finally { grid.writing = false; }
        }
        public override void BeginEdit()
        {
            base.BeginEdit();
            if (source != null && source.RowState != System.Data.DataRowState.Detached) source.BeginEdit();
        }
        public override void EndEdit()
        {
            base.EndEdit();
            if (source == null) return;
            if (source.RowState == System.Data.DataRowState.Detached) source.Table.Rows.Add(source);
            else source.EndEdit();
        }
    }

    public class ColumnManagerRow : CellRow { }
    public class GroupByRow : Row { }

    public class Cell
    {
        internal object stored;
        internal Control editControl;
        internal CellEditorManager editManager;
        Font font; CellEditorManager editor; HorizontalAlignment align;
        internal Cell(CellRow row, Column column) { ParentRow = row; ParentColumn = column; }
        public CellRow ParentRow { get; }
        internal Column ParentColumn { get; }
        GridControl Grid => ParentRow.grid;
        public object Value
        {
            get => ParentRow.Read(this);
            set
            {
                if (Equals(ParentRow.Read(this), value)) return;
                ParentRow.Write(this, value);
                Grid?.Changed(false);
                OnValueChanged();
            }
        }
        public bool ReadOnly { get; set; }
        public CellEditorManager CellEditorManager { get => editor; set { if (IsBeingEdited) LeaveEdit(false); editor = value; } }
        public CellEditorManager CellEditor => CellEditorManager;
        public CellViewerManager CellViewerManager { get; set; }
        public Control CellEditorControl => editControl;
        public bool IsBeingEdited => editControl != null;
        public HorizontalAlignment HorizontalAlignment { get => align; set { align = value; Grid?.Changed(false); } }
        public Font Font { get => font ?? Grid?.Font ?? Control.DefaultFont; set { font = value; Grid?.Changed(false); } }
        public event EventHandler ValueChanged, Click, DoubleClick;
        public event MouseEventHandler MouseDown;
        public event KeyEventHandler KeyDown;
        internal void OnValueChanged() => ValueChanged?.Invoke(this, EventArgs.Empty);
        internal void OnClick() => Click?.Invoke(this, EventArgs.Empty);
        internal void OnDoubleClick() => DoubleClick?.Invoke(this, EventArgs.Empty);
        internal void OnMouseDown(MouseEventArgs e) => MouseDown?.Invoke(this, e);
        internal void OnKeyDown(KeyEventArgs e) => KeyDown?.Invoke(this, e);

        // Opens the cell's editor (its CellEditorManager, else a text box) over the cell.
        public void EnterEdit()
        {
            var g = Grid;
            if (IsBeingEdited || g == null || ReadOnly || g.ReadOnly) return;
            g.EndEdit();
            editManager = editor ?? new TextEditor();
            editControl = editManager.Activate(this);
            g.editCell = this;
            g.ShowEditor(this);
        }

        // Closes the editor; with commit the editor's value becomes the cell's value.
        public void LeaveEdit(bool commit)
        {
            if (!IsBeingEdited) return;
            var c = editControl; var m = editManager;
            var v = m.GetValue(c);
            editControl = null; editManager = null;
            if (Grid != null) { if (Grid.editCell == this) Grid.editCell = null; Grid.HideEditor(c); }
            m.Deactivate(this, c);
            if (commit) Value = v;
        }

        public override string ToString() => Convert.ToString(Value) ?? "";
    }

    public class DataCell : Cell
    {
        internal DataCell(CellRow row, Column column) : base(row, column) { }
    }

    public class Column : IDisposable
    {
        internal GridControl grid;
        internal int visibleIndex = -1;
        string title; bool visible = true, fixedCol; int width; SortDirection sort;
        public Column(string fieldName) { FieldName = fieldName; }
        public string FieldName { get; }
        public string Title { get => title ?? FieldName; set { title = value; grid?.Changed(true); } }
        public bool Visible { get => visible; set { visible = value; grid?.Changed(true); } }
        public int Width { get => width; set { width = Math.Max(value, 0); grid?.Changed(true); } }
        public int MinimumWidth { get; set; } = 10;
        public bool Fixed { get => fixedCol; set { fixedCol = value; grid?.Changed(true); } }
        public bool CanBeGrouped { get; set; } = true;
        public int Index => grid == null ? -1 : grid.Columns.IndexOf(this);
        public int VisibleIndex
        {
            get => visibleIndex < 0 ? Index : visibleIndex;
            set { if (value == VisibleIndex) return; visibleIndex = value; grid?.Changed(true); VisibleIndexChanged?.Invoke(this, EventArgs.Empty); }
        }
        public event EventHandler VisibleIndexChanged;
        internal void OnVisibleIndexChanged() => VisibleIndexChanged?.Invoke(this, EventArgs.Empty);
        public SortDirection SortDirection { get => sort; set { if (sort == value) return; sort = value; grid?.SortChanged(this); } }
        internal void SetSort(SortDirection d) => sort = d;

        // Width that shows the title and every cell's text in the grid's font.
        public int GetFittedWidth()
        {
            var f = grid?.Font ?? Control.DefaultFont;
            int w = TextRenderer.MeasureText(Title ?? "", f).Width;
            if (grid != null) foreach (var r in grid.DataRows) w = Math.Max(w, TextRenderer.MeasureText(Convert.ToString(r.GetCell(this).Value) ?? "", r.GetCell(this).Font).Width);
            return Math.Max(w + 8, MinimumWidth);
        }
        public void Dispose() { }
    }

    public class CellList : IEnumerable<Cell>
    {
        readonly CellRow row;
        internal CellList(CellRow r) { row = r; }
        IEnumerable<Column> Cols => row.grid?.Columns ?? Enumerable.Empty<Column>();
        public int Count => Cols.Count();
        public Cell this[int index] => row.GetCell(Cols.ElementAt(index));
        public Cell this[string fieldName] => row.GetCell(row.grid?.Columns[fieldName]);
        public Cell this[Column column] => row.GetCell(column);
        public IEnumerator<Cell> GetEnumerator() => Cols.ToList().Select(row.GetCell).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    // The grid's collections: typed for callers, IList for the program's call layer.
    public abstract class GridList<T> : IList, IEnumerable<T> where T : class
    {
        internal readonly GridControl grid; internal readonly List<T> list = new List<T>();
        internal GridList(GridControl g) { grid = g; }
        public int Count => list.Count;
        public T this[int index] => list[index];
        public bool Contains(T item) => item != null && list.Contains(item);
        public virtual int IndexOf(T item) => list.IndexOf(item);
        public abstract void Clear();
        protected abstract void AddItem(T item);
        protected abstract void RemoveItem(T item);
        object IList.this[int index] { get => list[index]; set => throw new NotSupportedException(); }
        int IList.Add(object v) { AddItem((T)v); return list.IndexOf((T)v); }
        bool IList.Contains(object v) => v is T t && Contains(t);
        int IList.IndexOf(object v) => v is T t ? IndexOf(t) : -1;
        void IList.Insert(int index, object v) => throw new NotSupportedException();
        void IList.Remove(object v) { if (v is T t) RemoveItem(t); }
        void IList.RemoveAt(int index) => RemoveItem(list[index]);
        bool IList.IsReadOnly => false;
        bool IList.IsFixedSize => false;
        object ICollection.SyncRoot => this;
        bool ICollection.IsSynchronized => false;
        void ICollection.CopyTo(Array a, int index) => ((ICollection)list).CopyTo(a, index);
        public IEnumerator<T> GetEnumerator() => list.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ColumnList : GridList<Column>
    {
        internal ColumnList(GridControl g) : base(g) { }
        public Column this[string fieldName] => list.FirstOrDefault(c => string.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase));
        public void Add(Column c) { if (c.grid != null) throw new InvalidOperationException("The column already belongs to a grid."); c.grid = grid; list.Add(c); grid.Changed(true); }
        public void Remove(Column c)
        {
            if (!list.Remove(c)) return;
            grid.SortedColumns.Remove(c);
            foreach (var r in grid.DataRows) r.cells.Remove(c);
            c.grid = null; grid.Changed(true);
        }
        public override void Clear() { foreach (var c in list.ToList()) Remove(c); }
        protected override void AddItem(Column c) => Add(c);
        protected override void RemoveItem(Column c) => Remove(c);
    }

    public class DataRowList : GridList<DataRow>
    {
        internal DataRowList(GridControl g) : base(g) { }
        public override int IndexOf(DataRow r) => r.grid == grid ? r.index : -1;
        internal DataRow Append(System.Data.DataRow source)
        {
            var r = new DataRow { grid = grid, source = source, index = list.Count };
            list.Add(r); grid.Changed(true);
            return r;
        }
        // A new row; on a bound grid it carries a new DataTable row that joins the table at EndEdit.
        public DataRow AddNew() => Append(grid.table?.NewRow());
        internal void Detach(DataRow r)
        {
            if (r.grid != grid) return;
            grid.SelectedRows.Remove(r);
            if (grid.editCell?.ParentRow == r) grid.editCell.LeaveEdit(false);
            if (grid.CurrentRow == r) grid.CurrentRow = null;
            list.Remove(r); r.grid = null; r.index = -1;
            Renumber(); grid.Changed(true);
        }
        // Removing a bound row deletes its DataTable row; the grid follows the table's RowDeleted.
        public void Remove(DataRow r)
        {
            var s = r.source;
            if (s != null && s.RowState != System.Data.DataRowState.Detached && s.RowState != System.Data.DataRowState.Deleted) s.Delete();
            Detach(r);
        }
        public void RemoveAt(int index) => Remove(list[index]);
        public override void Clear() { foreach (var r in list.ToList()) Remove(r); }
        protected override void AddItem(DataRow r) => throw new NotSupportedException("Use AddNew.");
        protected override void RemoveItem(DataRow r) => Remove(r);
        internal void Renumber() { for (int i = 0; i < list.Count; i++) list[i].index = i; }
    }

    public class SelectedRowList : GridList<Row>
    {
        internal SelectedRowList(GridControl g) : base(g) { }
        public void Add(Row r)
        {
            if (r == null || r.grid != grid || list.Contains(r) || grid.SelectionMode == SelectionMode.None) return;
            if (grid.SelectionMode == SelectionMode.One) list.Clear();
            list.Add(r); grid.SelectionChanged();
        }
        public void Remove(Row r) { if (list.Remove(r)) grid.SelectionChanged(); }
        public override void Clear() { if (list.Count == 0) return; list.Clear(); grid.SelectionChanged(); }
        protected override void AddItem(Row r) => Add(r);
        protected override void RemoveItem(Row r) => Remove(r);
        internal bool Set(IEnumerable<Row> rows)
        {
            var n = rows.ToList();
            if (n.SequenceEqual(list)) return false;
            list.Clear(); list.AddRange(n); return true;
        }
    }

    public class SortedColumnList : GridList<Column>
    {
        internal SortedColumnList(GridControl g) : base(g) { }
        internal void Add(Column c, bool ascending)
        {
            if (c == null) return;
            c.SetSort(ascending ? SortDirection.Ascending : SortDirection.Descending);
            if (!list.Contains(c)) list.Add(c);
            grid.Sort();
        }
        public void Add(string fieldName, bool ascending) => Add(grid.Columns[fieldName], ascending);
        public void Remove(Column c) { if (list.Remove(c)) { c.SetSort(SortDirection.None); grid.Sort(); } }
        public override void Clear() { foreach (var c in list) c.SetSort(SortDirection.None); list.Clear(); grid.Sort(); }
        protected override void AddItem(Column c) => Add(c, true);
        protected override void RemoveItem(Column c) => Remove(c);
    }

    public class RowList : GridList<Row>
    {
        internal RowList(GridControl g) : base(g) { }
        public void Add(Row r) { r.grid = grid; list.Add(r); grid.Changed(true); }
        public void Remove(Row r) { if (list.Remove(r)) { r.grid = null; grid.Changed(true); } }
        public override void Clear() { foreach (var r in list.ToList()) Remove(r); }
        protected override void AddItem(Row r) => Add(r);
        protected override void RemoveItem(Row r) => Remove(r);
    }
}
