// Stand-in for DevComponents DotNetBar: Office-style forms, dock sites and the bar manager.
// The forms are plain Windows Forms; glass, colour tables, dock sites and shortcuts only style or
// route things in the real library and are kept here without effect.
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using DevComponents.DotNetBar.Rendering;

namespace DevComponents.DotNetBar
{
    public class Office2007Form : Form
    {
        public bool EnableGlass { get; set; } = true;
        public eOffice2007ColorScheme Office2007ColorTable { get; set; }
    }

    public class OfficeForm : Office2007Form { }

    /// <summary>An edge of a form where bars could dock; an empty panel here.</summary>
    public class DockSite : Panel { }

    public class DotNetBarManager : Component
    {
        public DotNetBarManager(IContainer container) { container?.Add(this); }
        public List<eShortcut> AutoDispatchShortcuts { get; } = new List<eShortcut>();
        public bool EnableFullSizeDock { get; set; }
        public Form ParentForm { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public DockSite TopDockSite { get; set; }
        public DockSite BottomDockSite { get; set; }
        public DockSite LeftDockSite { get; set; }
        public DockSite RightDockSite { get; set; }
        public DockSite ToolbarTopDockSite { get; set; }
        public DockSite ToolbarBottomDockSite { get; set; }
        public DockSite ToolbarLeftDockSite { get; set; }
        public DockSite ToolbarRightDockSite { get; set; }
    }
}
