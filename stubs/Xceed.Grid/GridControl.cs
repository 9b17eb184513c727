// Stand-in for Xceed.Grid.GridControl: a Windows Forms grid that binds a DataTable (DataSource/DataMember)
// or holds rows added in code, and shows them through a DataGridView in virtual mode.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Xceed.Grid.Viewers;

namespace Xceed.Grid
{
    // Holds the GridControl property callers read on the grid itself (C# forbids it on GridControl).
    public abstract class GridControlBase : Control { public GridControl GridControl => (GridControl)this; }

    public class GridControl : GridControlBase, ISupportInitialize
    {
        readonly DataGridView view = new DataGridView();
        internal DataTable table;
        internal Cell editCell;
        internal bool writing;
        object dataSource; string dataMember;
        int init; bool bindPending, pending, syncing;
        List<DataRow> shown = new List<DataRow>();
        Row current; Cell currentCell;
        SelectionMode selectionMode = SelectionMode.MultiExtended;

        public GridControl()
        {
            Columns = new ColumnList(this); DataRows = new DataRowList(this); SelectedRows = new SelectedRowList(this);
            SortedColumns = new SortedColumnList(this); FixedHeaderRows = new RowList(this);
            RowSelectorPane.Changed = FixedColumnSplitter.Changed = () => Changed(true);
            view.Dock = DockStyle.Fill; view.VirtualMode = true; view.ReadOnly = true;
            view.AllowUserToAddRows = view.AllowUserToDeleteRows = false; view.AllowUserToOrderColumns = true;
            view.SelectionMode = DataGridViewSelectionMode.FullRowSelect; view.BackgroundColor = SystemColors.Window;
            view.CellValueNeeded += (s, e) => e.Value = CellAt(e.RowIndex, e.ColumnIndex)?.Value;
            view.CellFormatting += ViewFormatting;
            view.CellPainting += ViewPainting;
            view.SelectionChanged += (s, e) => { if (!syncing) { if (SelectedRows.Set(view.SelectedRows.Cast<DataGridViewRow>().OrderBy(r => r.Index).Select(r => (Row)shown[r.Index]))) SelectedRowsChanged?.Invoke(this, EventArgs.Empty); } };
            view.CurrentCellChanged += (s, e) => { if (!syncing) SetCurrent(view.CurrentCell == null ? null : CellAt(view.CurrentCell.RowIndex, view.CurrentCell.ColumnIndex), false); };
            view.CellMouseDown += (s, e) => { var c = CellAt(e.RowIndex, e.ColumnIndex); if (c == null) return; var a = new MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta); c.OnMouseDown(a); c.ParentRow.OnMouseDown(a); };
            view.CellClick += (s, e) => { var c = CellAt(e.RowIndex, e.ColumnIndex); if (c == null) return; if (AllowCellNavigation) c.EnterEdit(); c.OnClick(); };
            view.CellDoubleClick += (s, e) => { var c = CellAt(e.RowIndex, e.ColumnIndex); if (c == null) return; c.OnDoubleClick(); c.ParentRow.OnDoubleClick(); };
            view.ColumnHeaderMouseClick += (s, e) => HeaderClick((Column)view.Columns[e.ColumnIndex].Tag);
            view.ColumnDisplayIndexChanged += (s, e) => { if (!syncing) { var c = (Column)e.Column.Tag; c.visibleIndex = e.Column.DisplayIndex; c.OnVisibleIndexChanged(); } };
            view.ColumnWidthChanged += (s, e) => { if (!syncing) ((Column)e.Column.Tag).Width = e.Column.Width; };
            view.Scroll += (s, e) => { if (!syncing) EndEdit(); };
            view.KeyDown += (s, e) => { currentCell?.OnKeyDown(e); if (!e.Handled) OnKeyDown(e); if (!e.Handled && e.KeyCode == Keys.F2) currentCell?.EnterEdit(); };
            view.MouseDown += (s, e) => OnMouseDown(e);
            view.Click += (s, e) => OnClick(e);
            view.DoubleClick += (s, e) => OnDoubleClick(e);
            Controls.Add(view);
        }

        public ColumnList Columns { get; }
        public DataRowList DataRows { get; }
        public SelectedRowList SelectedRows { get; }
        public SortedColumnList SortedColumns { get; }
        public RowList FixedHeaderRows { get; }
        public DataRow DataRowTemplate { get; set; } = new DataRow();
        public List<VisualGridElementStyle> DataRowTemplateStyles { get; } = new List<VisualGridElementStyle>();
        public RowSelector RowSelectorPane { get; } = new RowSelector();
        public RowSelector FixedColumnSplitter { get; } = new RowSelector();
        public bool ReadOnly { get; set; }
        public bool AllowCellNavigation { get; set; } = true;
        public Color SelectionBackColor { get; set; } = SystemColors.Highlight;
        public Color SelectionForeColor { get; set; } = SystemColors.HighlightText;
        public Color InactiveSelectionBackColor { get; set; } = SystemColors.Highlight;
        public Color InactiveSelectionForeColor { get; set; } = SystemColors.HighlightText;
        public SelectionMode SelectionMode
        {
            get => selectionMode;
            set { selectionMode = value; if (value == SelectionMode.One && SelectedRows.Count > 1) SelectedRows.Set(SelectedRows.Take(1)); Changed(true); }
        }
        public event EventHandler SelectedRowsChanged, CurrentRowChanged;

        public object DataSource { get => dataSource; set { dataSource = value; Bind(); } }
        public string DataMember { get => dataMember; set { dataMember = value; Bind(); } }

        public Row CurrentRow
        {
            get => current;
            set { if (current != value) SetCurrent(value is CellRow r && Columns.Count > 0 ? r.GetCell(currentCell?.ParentColumn ?? Columns[0]) : null, true, value); }
        }
        public Cell CurrentCell { get => currentCell; set { if (currentCell != value) SetCurrent(value, true); } }

        void SetCurrent(Cell cell, bool toView, Row row = null)
        {
            if (editCell != null && editCell != cell) EndEdit();
            var oldRow = current;
            currentCell = cell; current = cell?.ParentRow ?? row;
            if (toView) SyncCurrent();
            if (oldRow != current) CurrentRowChanged?.Invoke(this, EventArgs.Empty);
        }

        public void BeginInit() => init++;
        public void EndInit() { if (init > 0 && --init == 0) { if (bindPending) Bind(); Changed(true); } }

        // Commits the cell being edited.
        public void EndEdit() => editCell?.LeaveEdit(true);

        public IList<DataRow> GetSortedDataRows(bool recursive) => DataRows.ToList();

        public void ApplyStyleSheet(StyleSheet sheet)
        {
            if (sheet == null) return;
            DataRowTemplateStyles.Clear(); DataRowTemplateStyles.AddRange(sheet.DataRows); Changed(false);
        }

        // Binding: the DataTable named by DataSource (+ DataMember) fills the columns and rows and is followed.
        void Bind()
        {
            if (init > 0) { bindPending = true; return; }
            bindPending = false;
            var t = dataSource as DataTable ?? (dataSource as DataView)?.Table;
            if (dataSource is DataSet ds) t = string.IsNullOrEmpty(dataMember) ? (ds.Tables.Count > 0 ? ds.Tables[0] : null) : ds.Tables[dataMember];
            if (t == table) return;
            if (table != null)
            {
                table.RowChanged -= TableRowChanged; table.RowDeleted -= TableRowDeleted; table.TableCleared -= TableCleared; table.ColumnChanged -= TableColumnChanged;
                foreach (var r in DataRows) DataRows.Detach(r);
            }
            table = t;
            if (t == null) return;
            foreach (System.Data.DataColumn dc in t.Columns)
                if (Columns[dc.ColumnName] == null) Columns.Add(new Column(dc.ColumnName) { Title = dc.Caption });
            foreach (System.Data.DataRow r in t.Rows) if (r.RowState != DataRowState.Deleted) DataRows.Append(r);
            t.RowChanged += TableRowChanged; t.RowDeleted += TableRowDeleted; t.TableCleared += TableCleared; t.ColumnChanged += TableColumnChanged;
            Sort();
        }
        DataRow Find(System.Data.DataRow s) => DataRows.list.FirstOrDefault(r => r.source == s);
        void TableRowChanged(object sender, DataRowChangeEventArgs e)
        {
            if (e.Action == DataRowAction.Add && Find(e.Row) == null) DataRows.Append(e.Row);
            else Changed(false);
        }
        void TableRowDeleted(object sender, DataRowChangeEventArgs e) { var r = Find(e.Row); if (r != null) DataRows.Detach(r); }
        void TableCleared(object sender, DataTableClearEventArgs e) { foreach (var r in DataRows) DataRows.Detach(r); }
        void TableColumnChanged(object sender, DataColumnChangeEventArgs e)
        {
            if (writing) return;
            var c = Columns[e.Column.ColumnName]; var r = Find(e.Row);
            if (c != null && r != null) { Changed(false); r.GetCell(c).OnValueChanged(); }
        }

        // Sorting: the DataRows list is kept in the order of SortedColumns.
        internal void SortChanged(Column c)
        {
            if (c.SortDirection == SortDirection.None) SortedColumns.list.Remove(c);
            else if (!SortedColumns.list.Contains(c)) SortedColumns.list.Add(c);
            Sort();
        }
        void HeaderClick(Column c)
        {
            var d = c.SortDirection == SortDirection.Ascending ? SortDirection.Descending : SortDirection.Ascending;
            if ((ModifierKeys & Keys.Shift) == 0) foreach (var o in SortedColumns.list.Where(o => o != c).ToList()) { o.SetSort(SortDirection.None); SortedColumns.list.Remove(o); }
            c.SortDirection = d;
        }
        internal void Sort()
        {
            var keys = SortedColumns.list;
            if (keys.Count > 0)
            {
                var sorted = DataRows.list.OrderBy(r => r, Comparer<DataRow>.Create((a, b) =>
                {
                    foreach (var k in keys)
                    {
                        int n = Compare(a.GetCell(k).Value, b.GetCell(k).Value);
                        if (n != 0) return k.SortDirection == SortDirection.Descending ? -n : n;
                    }
                    return 0;
                })).ToList();
                DataRows.list.Clear(); DataRows.list.AddRange(sorted); DataRows.Renumber();
            }
            Changed(true);
        }
        static int Compare(object a, object b)
        {
            if (a == null || b == null) return a == null ? (b == null ? 0 : -1) : 1;
            if (a.GetType() == b.GetType() && a is IComparable ca) return ca.CompareTo(b);
            if (double.TryParse(a.ToString(), out var x) && double.TryParse(b.ToString(), out var y)) return x.CompareTo(y);
            return string.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCultureIgnoreCase);
        }

        internal void SelectionChanged() { SyncSelection(); SelectedRowsChanged?.Invoke(this, EventArgs.Empty); }

        // Display: the view is brought in step with the model once per batch of changes.
        internal void Changed(bool structure)
        {
            if (init > 0 || !IsHandleCreated) return;
            if (!structure) { view.Invalidate(); return; }
            if (pending) return;
            pending = true; BeginInvoke((Action)SyncView);
        }
        protected override void OnHandleCreated(EventArgs e) { base.OnHandleCreated(e); SyncView(); }

        void SyncView()
        {
            pending = false;
            if (IsDisposed) return;
            syncing = true;
            try
            {
                var cols = Columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex).ThenBy(c => c.Index).ToList();
                shown = DataRows.list.Where(r => r.Visible).ToList();
                view.RowCount = 0;
                view.Columns.Clear();
                foreach (var c in cols)
                    view.Columns.Add(new DataGridViewTextBoxColumn
                    {
                        Tag = c, HeaderText = c.Title, Width = Math.Max(c.Width > 0 ? c.Width : c.GetFittedWidth(), 2), Frozen = c.Fixed,
                        SortMode = DataGridViewColumnSortMode.Programmatic, MinimumWidth = Math.Max(c.MinimumWidth, 2),
                    });
                foreach (DataGridViewColumn vc in view.Columns)
                {
                    var d = ((Column)vc.Tag).SortDirection;
                    vc.HeaderCell.SortGlyphDirection = d == SortDirection.Ascending ? SortOrder.Ascending : d == SortDirection.Descending ? SortOrder.Descending : SortOrder.None;
                }
                view.ColumnHeadersVisible = FixedHeaderRows.OfType<ColumnManagerRow>().Any(r => r.Visible);
                view.RowHeadersVisible = RowSelectorPane.Visible;
                view.RowHeadersDefaultCellStyle.BackColor = RowSelectorPane.BackColor.IsEmpty ? SystemColors.Control : RowSelectorPane.BackColor;
                view.MultiSelect = SelectionMode == SelectionMode.MultiSimple || SelectionMode == SelectionMode.MultiExtended;
                view.DefaultCellStyle.SelectionBackColor = SelectionBackColor; view.DefaultCellStyle.SelectionForeColor = SelectionForeColor;
                if (view.Columns.Count > 0) view.RowCount = shown.Count;
            }
            finally { syncing = false; }
            SyncSelection(); SyncCurrent();
            if (editCell != null) ShowEditor(editCell);
        }
        void SyncSelection()
        {
            if (!IsHandleCreated || pending) return;
            syncing = true;
            try
            {
                view.ClearSelection();
                foreach (var r in SelectedRows.list.OfType<DataRow>()) { int i = shown.IndexOf(r); if (i >= 0 && i < view.RowCount) view.Rows[i].Selected = true; }
            }
            finally { syncing = false; }
        }
        void SyncCurrent()
        {
            if (!IsHandleCreated || pending) return;
            syncing = true;
            try
            {
                var p = Place(currentCell);
                view.CurrentCell = p.X < 0 ? null : view[p.X, p.Y];
            }
            catch (InvalidOperationException) { }
            finally { syncing = false; }
            SyncSelection();
        }
        Point Place(Cell c)
        {
            int y = c == null ? -1 : shown.IndexOf(c.ParentRow as DataRow);
            int x = y < 0 ? -1 : view.Columns.Cast<DataGridViewColumn>().ToList().FindIndex(vc => vc.Tag == c.ParentColumn);
            return x < 0 || y >= view.RowCount ? new Point(-1, -1) : new Point(x, y);
        }
        Cell CellAt(int row, int col) =>
            row < 0 || col < 0 || row >= shown.Count || col >= view.Columns.Count ? null : shown[row].GetCell((Column)view.Columns[col].Tag);

        internal void ScrollTo(Row r)
        {
            if (!IsHandleCreated) return;
            if (pending) SyncView();
            int i = shown.IndexOf(r as DataRow);
            if (i >= 0 && i < view.RowCount) view.FirstDisplayedScrollingRowIndex = i;
        }

        void ViewFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            var c = CellAt(e.RowIndex, e.ColumnIndex);
            if (c == null) return;
            var st = DataRowTemplateStyles.Count > 0 ? DataRowTemplateStyles[e.RowIndex % DataRowTemplateStyles.Count] : null;
            var back = !c.ParentRow.BackColor.IsEmpty ? c.ParentRow.BackColor : st != null && !st.BackColor.IsEmpty ? st.BackColor : DataRowTemplate?.BackColor ?? Color.Empty;
            if (!back.IsEmpty) e.CellStyle.BackColor = back;
            e.CellStyle.Font = c.Font;
            e.CellStyle.Alignment = c.HorizontalAlignment == HorizontalAlignment.Center ? DataGridViewContentAlignment.MiddleCenter
                : c.HorizontalAlignment == HorizontalAlignment.Right ? DataGridViewContentAlignment.MiddleRight : DataGridViewContentAlignment.MiddleLeft;
            if (!Focused && !view.Focused) { e.CellStyle.SelectionBackColor = InactiveSelectionBackColor; e.CellStyle.SelectionForeColor = InactiveSelectionForeColor; }
        }
        void ViewPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            if (!(CellAt(e.RowIndex, e.ColumnIndex) is Cell c) || !(c.CellViewerManager is CheckBoxViewer)) return;
            e.PaintBackground(e.CellBounds, true);
            var b = e.CellBounds; int s = Math.Min(13, b.Height - 2);
            ControlPaint.DrawCheckBox(e.Graphics, b.X + (b.Width - s) / 2, b.Y + (b.Height - s) / 2, s, s, Editors.CellEditorManager.ToBool(c.Value) ? ButtonState.Checked : ButtonState.Normal);
            e.Handled = true;
        }

        // Editing: the editor control is laid over the cell being edited.
        internal void ShowEditor(Cell c)
        {
            var ctl = c.CellEditorControl;
            if (!IsHandleCreated || ctl == null) return;
            if (pending) SyncView();
            var p = Place(c);
            if (p.X < 0) return;
            syncing = true;
            try
            {
                if (ctl.Parent != view) { view.Controls.Add(ctl); ctl.KeyDown += EditorKeyDown; ctl.Leave += EditorLeave; }
                ctl.Bounds = view.GetCellDisplayRectangle(p.X, p.Y, false); ctl.Visible = true; ctl.BringToFront(); ctl.Focus();
            }
            finally { syncing = false; }
            SyncCurrent();
        }
        internal void HideEditor(Control ctl)
        {
            if (ctl.Parent != view) return;
            ctl.KeyDown -= EditorKeyDown; ctl.Leave -= EditorLeave;
            bool focus = ctl.ContainsFocus;
            syncing = true;
            try { ctl.Visible = false; view.Controls.Remove(ctl); if (focus) view.Focus(); }
            finally { syncing = false; }
            SyncCurrent();
            view.Invalidate();
        }
        void EditorKeyDown(object sender, KeyEventArgs e)
        {
            var c = editCell;
            if (c == null || c.CellEditorControl != sender) return;
            c.OnKeyDown(e);
            if (e.Handled) return;
            if (e.KeyCode == Keys.Enter) { c.LeaveEdit(true); e.Handled = true; }
            else if (e.KeyCode == Keys.Escape) { c.LeaveEdit(false); e.Handled = true; }
        }
        void EditorLeave(object sender, EventArgs e) { if (!syncing && editCell?.CellEditorControl == sender) editCell.LeaveEdit(true); }
    }
}
