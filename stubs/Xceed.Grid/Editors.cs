// Stand-in for Xceed.Grid.Editors (cell editors), Xceed.Grid.Viewers (cell viewers) and Xceed.Editors
// (WinComboBox, WinCheckBox): each editor lends its template control to the cell being edited.
using System;
using System.Windows.Forms;
using Xceed.Editors;

namespace Xceed.Grid.Editors
{
    public delegate void CellEditorEventHandler(object sender, CellEditorEventArgs e);

    public class CellEditorEventArgs : EventArgs
    {
        public CellEditorEventArgs(Control control) { Control = control; }
        public Control Control { get; }
    }

    public abstract class CellEditorManager
    {
        internal readonly Control template;
        protected CellEditorManager(Control templateControl) { template = templateControl; }
        public event CellEditorEventHandler ActivatingControl, DeactivatingControl;
        protected abstract void SetValue(Control control, object value);
        protected internal abstract object GetValue(Control control);
        internal Control Activate(Cell cell)
        {
            SetValue(template, cell.Value);
            ActivatingControl?.Invoke(this, new CellEditorEventArgs(template));
            return template;
        }
        internal void Deactivate(Cell cell, Control control) => DeactivatingControl?.Invoke(this, new CellEditorEventArgs(control));
        internal static bool ToBool(object v) => v is bool b ? b : bool.TryParse(Convert.ToString(v), out b) ? b : Convert.ToString(v) == "1";
    }

    class TextEditor : CellEditorManager
    {
        public TextEditor() : base(new TextBox { BorderStyle = BorderStyle.None }) { }
        protected override void SetValue(Control c, object v) => c.Text = Convert.ToString(v);
        protected internal override object GetValue(Control c) => c.Text;
    }

    public class ComboBoxEditor : CellEditorManager
    {
        public ComboBoxEditor() : base(new WinComboBox()) { }
        public WinComboBox TemplateControl => (WinComboBox)template;
        public ComboBox.ObjectCollection Items => TemplateControl.Items;
        protected override void SetValue(Control c, object v) => ((WinComboBox)c).Value = v;
        protected internal override object GetValue(Control c) => ((WinComboBox)c).Value;
    }

    public class CheckBoxEditor : CellEditorManager
    {
        public CheckBoxEditor() : base(new WinCheckBox()) { }
        public WinCheckBox TemplateControl => (WinCheckBox)template;
        protected override void SetValue(Control c, object v) => ((WinCheckBox)c).Checked = ToBool(v);
        protected internal override object GetValue(Control c) => ((WinCheckBox)c).Checked;
    }
}

namespace Xceed.Grid.Viewers
{
    public abstract class CellViewerManager
    {
        internal readonly Control template;
        protected CellViewerManager(Control templateControl) { template = templateControl; }
    }

    // Cells with this viewer are drawn as a check box showing the cell's value.
    public class CheckBoxViewer : CellViewerManager
    {
        public CheckBoxViewer() : base(new WinCheckBox()) { }
        public WinCheckBox TemplateControl => (WinCheckBox)template;
    }
}

namespace Xceed.Editors
{
    public class WinComboBox : ComboBox
    {
        public WinComboBox() { AllowFreeText = true; }
        public bool AllowFreeText
        {
            get => DropDownStyle != ComboBoxStyle.DropDownList;
            set => DropDownStyle = value ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList;
        }
        // The chosen item, or the typed text where free text is allowed.
        public object Value
        {
            get => SelectedItem ?? (AllowFreeText && Text.Length > 0 ? Text : null);
            set
            {
                int i = value == null ? -1 : Items.IndexOf(value);
                if (i < 0 && value != null) i = FindStringExact(Convert.ToString(value));
                SelectedIndex = i;
                if (i < 0 && AllowFreeText) Text = Convert.ToString(value);
            }
        }
    }

    public class WinCheckBox : CheckBox
    {
        public WinCheckBox() { CheckAlign = System.Drawing.ContentAlignment.MiddleCenter; BackColor = System.Drawing.SystemColors.Window; }
    }
}
