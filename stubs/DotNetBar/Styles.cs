// Stand-in for DevComponents DotNetBar: the enumerations and style objects the designers set.
// Most only pick the real library's drawing and change nothing here; eBorderType, eOrientation and
// eItemAlignment give a label's border and the items' layout.
namespace DevComponents.DotNetBar
{
    public enum eCornerType { Square }
    public enum eColorSchemePart { PanelBackground, PanelBackground2, ItemPressedBackground, ItemPressedBackground2 }
    public enum eButtonStyle { ImageAndText }
    public enum eDotNetBarStyle { Office2003, Office2007, Metro }
    public enum eShortcut { F1, CtrlA, CtrlC, CtrlV, CtrlX, CtrlY, CtrlZ, Del, Ins }
    public enum eBorderType { None, SingleLine }
    public enum eBarType { Toolbar, StatusBar }
    public enum eOrientation { Horizontal, Vertical }
    public enum eItemAlignment { Near, Far }

    /// <summary>Background/title style of a bar or container (styling only).</summary>
    public class ElementStyle
    {
        public eCornerType CornerType { get; set; }
        public string Class { get; set; }
        public eColorSchemePart BackColorSchemePart { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
    }
}

namespace DevComponents.DotNetBar.Rendering
{
    public enum eOffice2007ColorScheme { Silver }
}

namespace DevComponents.Editors
{
    /// <summary>A combo entry with a text; lists show it by its Text.</summary>
    public class ComboItem
    {
        public string Text { get; set; }
        public override string ToString() => Text;
    }
}
