// Stand-in for DevComponents DotNetBar: the items a bar, ribbon bar, item panel or item container
// shows. Each item owns a Windows Forms control (label, button, combo box, track bar, check box,
// spinner) that its host places; the item's properties and events are those of that control.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Unlike DotNetBar, where items are painted by their container, each item here wraps a real
    /// Windows Forms control, so it looks and behaves like that control.
    /// </summary>
    public abstract class BaseItem : Component
    {
        string text;
        bool visible = true, stretch, beginGroup;
        int width;
        eItemAlignment alignment;

        protected BaseItem(Control control) { HostedControl = control; }

        internal Control HostedControl { get; }
        /// <summary>The control that shows Text.</summary>
        protected virtual Control TextControl => HostedControl;

        public string Name { get => HostedControl.Name; set => HostedControl.Name = value; }
        public string Text { get => text; set { text = value; TextControl.Text = value; Relayout(); } }
        public bool Visible { get => visible; set { visible = value; HostedControl.Visible = value; Relayout(); } }
        /// <summary>Fixed width; 0 sizes the item to its text.</summary>
        public int Width { get => width; set { width = value; Relayout(); } }
        /// <summary>Takes the room left over in a row.</summary>
        public bool Stretch { get => stretch; set { stretch = value; Relayout(); } }
        /// <summary>Starts a group: a gap before the item.</summary>
        public bool BeginGroup { get => beginGroup; set { beginGroup = value; Relayout(); } }
        public eItemAlignment ItemAlignment { get => alignment; set { alignment = value; Relayout(); } }

        internal virtual Size Measure() => TextSize(8);

        protected Size TextSize(int pad, int padHeight = 6)
        {
            var font = HostedControl.Font;
            return new Size(width > 0 ? width : TextRenderer.MeasureText(text ?? "", font).Width + pad, font.Height + padHeight);
        }

        /// <summary>Lays out again every host this item sits in, innermost first.</summary>
        protected void Relayout()
        {
            for (var c = HostedControl.Parent; c is ItemHostControl; c = c.Parent) c.PerformLayout();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) HostedControl.Dispose();
            base.Dispose(disposing);
        }
    }

    /// <summary>Groups sub-items in a row inside a bar or item panel.</summary>
    public class ItemContainer : BaseItem
    {
        public ItemContainer() : base(new ItemHostControl()) { }
        ItemHostControl Host => (ItemHostControl)HostedControl;
        public SubItemsCollection SubItems => Host.Items;
        /// <summary>
        /// Both styles are kept and never read, so a container draws no background or title.
        /// </summary>
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        internal override Size Measure() => Host.Measure();
    }

    public class LabelItem : BaseItem
    {
        public LabelItem() : base(new Label { AutoSize = false, TextAlign = ContentAlignment.MiddleLeft }) { }
        Label Label => (Label)HostedControl;
        public Color BackColor { get => Label.BackColor; set => Label.BackColor = value; }
        public Color ForeColor { get => Label.ForeColor; set => Label.ForeColor = value; }
        public eBorderType BorderType
        {
            get => Label.BorderStyle == BorderStyle.FixedSingle ? eBorderType.SingleLine : eBorderType.None;
            set => Label.BorderStyle = value == eBorderType.SingleLine ? BorderStyle.FixedSingle : BorderStyle.None;
        }
    }

    public class ButtonItem : BaseItem
    {
        public ButtonItem() : base(new Button()) { HostedControl.Click += (s, e) => Click?.Invoke(this, e); }
        public event EventHandler Click;
        /// <summary>
        /// Stored and never read: the button always shows its text.
        /// </summary>
        public eButtonStyle ButtonStyle { get; set; }
        /// <summary>
        /// Stored and never read: the button has no expand part.
        /// </summary>
        public int SubItemsExpandWidth { get; set; }
        /// <summary>Icon-font glyph drawn beside the text in the real library; not drawn here.</summary>
        public string Symbol { get; set; }
        internal override Size Measure() => TextSize(24, 12);
    }

    /// <summary>An on/off switch: a click toggles Value.</summary>
    public class SwitchButtonItem : BaseItem
    {
        /// <summary>
        /// A plain check box stands in for the drawn switch, so it shows its Text beside a tick box
        /// rather than on and off captions.
        /// </summary>
        public SwitchButtonItem() : base(new CheckBox()) { Box.CheckedChanged += (s, e) => ValueChanged?.Invoke(this, e); }
        CheckBox Box => (CheckBox)HostedControl;
        public event EventHandler ValueChanged;
        public bool Value { get => Box.Checked; set => Box.Checked = value; }
        internal override Size Measure() => TextSize(28);
    }

    public class ComboBoxItem : BaseItem
    {
        int comboWidth = 64;

        public ComboBoxItem() : base(new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList })
        {
            Combo.SelectedIndexChanged += (s, e) => SelectedIndexChanged?.Invoke(this, e);
        }

        ComboBox Combo => (ComboBox)HostedControl;
        public event EventHandler SelectedIndexChanged;
        public ComboBox.ObjectCollection Items => Combo.Items;
        public string DisplayMember { get => Combo.DisplayMember; set => Combo.DisplayMember = value; }
        public object SelectedItem => Combo.SelectedItem;

        /// <summary>Selects an item, or none with -1; any other index that names no item throws.</summary>
        public int SelectedIndex
        {
            get => Combo.SelectedIndex;
            set
            {
                if (value < -1 || value >= Combo.Items.Count)
                    throw new ArgumentOutOfRangeException(nameof(SelectedIndex), value, "No item at this index.");
                Combo.SelectedIndex = value;
            }
        }

        public int ComboWidth { get => comboWidth; set { comboWidth = value; Relayout(); } }
        public int DropDownHeight { get => Combo.DropDownHeight; set => Combo.DropDownHeight = value; }
        public int ItemHeight { get => Combo.ItemHeight; set => Combo.ItemHeight = value; }
        internal override Size Measure() => new Size(comboWidth, Combo.Height);
    }

    /// <summary>A track bar with a caption (Text) on its left; Value stays within Minimum..Maximum.</summary>
    public class SliderItem : BaseItem
    {
        readonly Label label = new Label { AutoSize = false, Dock = DockStyle.Left, Width = 38, TextAlign = ContentAlignment.MiddleLeft };
        readonly TrackBar track = new TrackBar { AutoSize = false, Dock = DockStyle.Fill, TickStyle = TickStyle.None };
        int minimum, maximum = 100, value;

        public SliderItem() : base(new Panel())
        {
            HostedControl.Controls.Add(track);
            HostedControl.Controls.Add(label);
            track.SetRange(minimum, maximum);
            track.ValueChanged += (s, e) => Value = track.Value;
        }

        protected override Control TextControl => label;
        public event EventHandler ValueChanged;
        public int LabelWidth { get => label.Width; set => label.Width = value; }
        public int Minimum { get => minimum; set { minimum = value; if (maximum < value) maximum = value; SetRange(); } }
        public int Maximum { get => maximum; set { maximum = value; if (minimum > value) minimum = value; SetRange(); } }

        public int Value
        {
            get => value;
            set
            {
                int v = Math.Max(minimum, Math.Min(maximum, value));
                if (v == this.value) return;
                this.value = v;
                track.Value = v;
                ValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        void SetRange() { track.SetRange(minimum, maximum); Value = value; }

        internal override Size Measure() => new Size(Width > 0 ? Width : LabelWidth + 100, Math.Max(HostedControl.Font.Height + 6, 24));
    }

    /// <summary>A spinning ring, drawn while started and blank when stopped.</summary>
    public class CircularProgressItem : BaseItem
    {
        /// <summary>
        /// The real item's progress types, colours and value are absent: Start and Stop only show
        /// or blank a turning arc.
        /// </summary>
        public CircularProgressItem() : base(new Spinner()) { }
        public void Start() => ((Spinner)HostedControl).Running = true;
        public void Stop() => ((Spinner)HostedControl).Running = false;
        internal override Size Measure() => new Size(22, 22);

        class Spinner : Control
        {
            readonly Timer timer = new Timer { Interval = 100 };
            int angle;

            public Spinner()
            {
                DoubleBuffered = true;
                timer.Tick += (s, e) => { angle = (angle + 30) % 360; Invalidate(); };
            }

            public bool Running { get => timer.Enabled; set { timer.Enabled = value; Invalidate(); } }

            protected override void OnPaint(PaintEventArgs e)
            {
                base.OnPaint(e);
                if (!Running) return;
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                using (var pen = new Pen(SystemColors.Highlight, 3))
                    e.Graphics.DrawArc(pen, 3, 3, Width - 7, Height - 7, angle, 270);
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing) timer.Dispose();
                base.Dispose(disposing);
            }
        }
    }
}
