// Stand-in for DevComponents DotNetBar: the controls that show items (Bar, RibbonBar, ItemPanel)
// and the item list they share with ItemContainer. Each item owns a Windows Forms control; a host
// places those controls in a row or a column.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>The items of a host; adding an item puts its control on the host.</summary>
    public class SubItemsCollection : IEnumerable<BaseItem>
    {
        readonly List<BaseItem> list = new List<BaseItem>();
        readonly ItemHostControl host;
        internal SubItemsCollection(ItemHostControl host) { this.host = host; }

        public void AddRange(BaseItem[] items)
        {
            foreach (var item in items) { list.Add(item); host.Controls.Add(item.HostedControl); }
            host.PerformLayout();
        }

        public IEnumerator<BaseItem> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => list.GetEnumerator();
    }

    /// <summary>
    /// Lays out its visible items left to right (Far-aligned ones from the right, Stretch ones
    /// sharing the room left over, BeginGroup ones after a gap) or top to bottom at full width.
    /// </summary>
    public class ItemHostControl : Control
    {
        const int Gap = 3;
        internal bool Vertical;

        public ItemHostControl() { Items = new SubItemsCollection(this); DoubleBuffered = true; }

        public SubItemsCollection Items { get; }

        internal Size Measure()
        {
            var sizes = Items.Where(i => i.Visible).Select(i => i.Measure()).ToList();
            if (sizes.Count == 0) return Size.Empty;
            return Vertical
                ? new Size(sizes.Max(s => s.Width), sizes.Sum(s => s.Height))
                : new Size(sizes.Sum(s => s.Width + Gap), sizes.Max(s => s.Height));
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            var r = DisplayRectangle;
            var shown = Items.Where(i => i.Visible).ToList();
            if (Vertical)
            {
                int y = r.Top;
                foreach (var item in shown)
                {
                    int h = item.Measure().Height;
                    item.HostedControl.SetBounds(r.Left, y, r.Width, h);
                    y += h;
                }
                return;
            }
            int groups = shown.Count(i => i.BeginGroup) * 2 * Gap;
            int fixedWidth = shown.Where(i => !i.Stretch).Sum(i => i.Measure().Width) + shown.Count * Gap + groups;
            int stretched = shown.Count(i => i.Stretch);
            int stretchWidth = stretched == 0 ? 0 : Math.Max(20, (r.Width - fixedWidth) / stretched);
            int left = r.Left + Gap, right = r.Right;
            foreach (var item in shown)
            {
                var size = item.Measure();
                int w = item.Stretch ? stretchWidth : size.Width;
                int h = Math.Min(r.Height, size.Height);
                int y = r.Top + (r.Height - h) / 2;
                if (item.BeginGroup) { if (item.ItemAlignment == eItemAlignment.Far) right -= 2 * Gap; else left += 2 * Gap; }
                if (item.ItemAlignment == eItemAlignment.Far)
                {
                    right -= w + Gap;
                    item.HostedControl.SetBounds(right, y, w, h);
                }
                else
                {
                    item.HostedControl.SetBounds(left, y, w, h);
                    left += w + Gap;
                }
            }
        }
    }

    /// <summary>A toolbar or status bar showing its items in a row.</summary>
    public class Bar : ItemHostControl, ISupportInitialize
    {
        public bool AntiAlias { get; set; }
        public eBarType BarType { get; set; }
        public bool Stretch { get; set; }
        public bool RoundCorners { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public void BeginInit() => SuspendLayout();
        public void EndInit() => ResumeLayout(true);
    }

    /// <summary>A ribbon group showing its items in a row; its title is not drawn.</summary>
    public class RibbonBar : ItemHostControl
    {
        public bool AutoOverflowEnabled { get; set; }
        public bool ContainerControlProcessDialogKey { get; set; }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle BackgroundMouseOverStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyleMouseOver { get; } = new ElementStyle();
        public bool TitleVisible { get; set; } = true;
        public eDotNetBarStyle Style { get; set; }
    }

    /// <summary>A panel showing its items in its LayoutOrientation.</summary>
    public class ItemPanel : ItemHostControl
    {
        public bool ContainerControlProcessDialogKey { get; set; }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eOrientation LayoutOrientation
        {
            get => Vertical ? eOrientation.Vertical : eOrientation.Horizontal;
            set { Vertical = value == eOrientation.Vertical; PerformLayout(); }
        }
    }
}
