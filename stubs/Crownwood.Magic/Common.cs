// Stands in for Crownwood.Magic.Common (DotNetMagic): the style and direction settings the menu bar takes.
namespace Crownwood.Magic.Common
{
    public enum VisualStyle { IDE, Plain }
    public enum Direction { Horizontal, Vertical }
}
