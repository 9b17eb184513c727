// Stands in for Crownwood.Magic.Controls (DotNetMagic): the tab control and its pages, on the Windows Forms ones.
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.Magic.Controls
{
    public class TabControl : System.Windows.Forms.TabControl
    {
        public enum HideTabsModes { ShowAlways, HideAlways }
        HideTabsModes _hideTabsMode;

        public Color ButtonActiveColor { get; set; }
        public Color ButtonInactiveColor { get; set; }
        public bool ShowClose { get; set; }
        public bool DragFromControl { get; set; }
        public bool IDEPixelBorder { get; set; }
        public bool PositionTop { get => Alignment == TabAlignment.Top; set => Alignment = value ? TabAlignment.Top : TabAlignment.Bottom; }
        public new TabPage SelectedTab { get => base.SelectedTab as TabPage; set => base.SelectedTab = value; }

        // HideAlways shrinks the tab strip to nothing, so pages change only through SelectedIndex/SelectedTab.
        public HideTabsModes HideTabsMode
        {
            get => _hideTabsMode;
            set
            {
                _hideTabsMode = value;
                bool hide = value == HideTabsModes.HideAlways;
                Appearance = hide ? TabAppearance.FlatButtons : TabAppearance.Normal;
                SizeMode = hide ? TabSizeMode.Fixed : TabSizeMode.Normal;
                ItemSize = hide ? new Size(0, 1) : Size.Empty;
            }
        }
    }

    public class TabPage : System.Windows.Forms.TabPage
    {
        bool _selected;
        Icon _icon;

        public string Title { get => Text; set => Text = value; }

        public bool Selected
        {
            get => Parent is System.Windows.Forms.TabControl tc ? tc.SelectedTab == this : _selected;
            set { _selected = value; if (value && Parent is System.Windows.Forms.TabControl tc) tc.SelectedTab = this; }
        }

        // The icon is shown on the tab through the owning control's image list.
        public Icon Icon { get => _icon; set { _icon = value; ShowIcon(); } }

        protected override void OnParentChanged(System.EventArgs e)
        {
            base.OnParentChanged(e);
            ShowIcon();
            if (_selected) Selected = true;
        }

        void ShowIcon()
        {
            if (_icon == null || !(Parent is System.Windows.Forms.TabControl tc)) return;
            if (tc.ImageList == null) tc.ImageList = new ImageList();
            tc.ImageList.Images.Add(_icon);
            ImageIndex = tc.ImageList.Images.Count - 1;
        }
    }
}
