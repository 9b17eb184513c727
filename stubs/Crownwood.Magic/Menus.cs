// Stands in for Crownwood.Magic.Menus (DotNetMagic): menu commands and the menu bar that shows them, on a Windows Forms MenuStrip.
using System;
using System.Drawing;
using System.Windows.Forms;
using Crownwood.Magic.Collections;
using Crownwood.Magic.Common;

namespace Crownwood.Magic.Menus
{
    public enum Animate { No, Yes, System }
    public enum Animation { System }

    public class MenuCommand
    {
        string _text, _description;
        bool _enabled = true, _visible = true, _checked;
        Image _image;
        internal event EventHandler Changed;
        public event EventHandler Click;

        public MenuCommand() : this("") { }
        public MenuCommand(string text) { _text = text; MenuCommands.Changed += (s, e) => OnChanged(); }
        public MenuCommand(string text, EventHandler clickHandler) : this(text) { Click += clickHandler; }

        public MenuCommandCollection MenuCommands { get; } = new MenuCommandCollection();
        // The child command of this text, so lookups can chain: mc(txtFile)(txtFileOpenDB).
        public MenuCommand this[string text] => MenuCommands[text];
        public string Text { get => _text; set { _text = value; OnChanged(); } }
        public string Description { get => _description; set { _description = value; OnChanged(); } }
        public bool Enabled { get => _enabled; set { _enabled = value; OnChanged(); } }
        public bool Visible { get => _visible; set { _visible = value; OnChanged(); } }
        public bool Checked { get => _checked; set { _checked = value; OnChanged(); } }
        public Image Image { get => _image; set { _image = value; OnChanged(); } }
        public object Tag { get; set; }

        public virtual void OnClick(EventArgs e) { if (_enabled) Click?.Invoke(this, e); }
        void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);

        internal static ToolStripItem CreateItem(MenuCommand c)
        {
            if (c.Text == "-") return new ToolStripSeparator { Tag = c, Available = c.Visible };
            var item = new ToolStripMenuItem { Tag = c };
            item.Click += (s, e) => { if (c.MenuCommands.Count == 0) c.OnClick(EventArgs.Empty); };
            item.DropDownOpening += (s, e) => Sync(item, c);
            Sync(item, c);
            return item;
        }

        internal static void Sync(ToolStripItem item, MenuCommand c)
        {
            item.Available = c.Visible;
            if (!(item is ToolStripMenuItem m)) return;
            m.Text = c.Text; m.Enabled = c.Enabled; m.Checked = c.Checked; m.Image = c.Image; m.ToolTipText = c.Description;
            m.DropDownItems.Clear();
            foreach (MenuCommand sub in c.MenuCommands) m.DropDownItems.Add(CreateItem(sub));
        }
    }

    public class MenuControl : MenuStrip
    {
        public MenuControl() { MenuCommands.Changed += (s, e) => Rebuild(); }

        public MenuCommandCollection MenuCommands { get; } = new MenuCommandCollection();
        public Animate Animate { get; set; }
        public Animation AnimateStyle { get; set; }
        public int AnimateTime { get; set; }
        public VisualStyle Style { get; set; }
        public Color HighlightBackColor { get; set; }
        public Color HighlightTextColor { get; set; }
        public Color SelectedBackColor { get; set; }
        public Color SelectedTextColor { get; set; }
        public Direction Direction
        {
            get => LayoutStyle == ToolStripLayoutStyle.VerticalStackWithOverflow ? Direction.Vertical : Direction.Horizontal;
            set => LayoutStyle = value == Direction.Vertical ? ToolStripLayoutStyle.VerticalStackWithOverflow : ToolStripLayoutStyle.HorizontalStackWithOverflow;
        }

        void Rebuild()
        {
            foreach (ToolStripItem i in Items) if (i.Tag is MenuCommand old) old.Changed -= OnCommandChanged;
            Items.Clear();
            foreach (MenuCommand c in MenuCommands) { c.Changed += OnCommandChanged; Items.Add(MenuCommand.CreateItem(c)); }
        }

        void OnCommandChanged(object sender, EventArgs e)
        {
            foreach (ToolStripItem i in Items) if (i.Tag == sender) MenuCommand.Sync(i, (MenuCommand)sender);
        }
    }
}
