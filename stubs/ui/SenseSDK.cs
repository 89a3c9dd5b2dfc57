// Stand-in for the BribeRia SenseSDK control library (header, list, textbox, button, combo and
// message box), built on plain WinForms. Only the members that the program calls are here.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace BribeRia.SenseSDK
{
    public enum SenseMessageBoxButtons { OK = 0, OKCancel = 1, YesNo = 2 }

    public static class SenseColors
    {
        public static Color List_Background { get { return Color.FromArgb(239, 235, 239); } }
    }

    /// <summary>A header bar that shows its Text centred, in a smaller font when it would not fit.</summary>
    public class SenseHeaderControl : Control
    {
        public SenseHeaderControl() { SetStyle(ControlStyles.ResizeRedraw, true); }

        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var font = Font;
            while (font.Size > 6 && e.Graphics.MeasureString(Text, font).Width > Width)
                font = new Font(font.FontFamily, font.Size - 1, font.Style);
            TextRenderer.DrawText(e.Graphics, Text, font, ClientRectangle, ForeColor,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
        }
    }

    public class SenseTextboxControl : TextBox { }

    public class SenseButtonControl : Button { }

    public delegate void SenseItemClickHandler(object Sender);

    /// <summary>An item of a SenseListControl: the list numbers it and raises OnClick on a tap.</summary>
    public abstract class SensePanelItemBase
    {
        public int Index { get; set; }
        public bool ShowSeparator { get; set; }
        public event SenseItemClickHandler OnClick;

        /// <summary>The text the list shows for this item.</summary>
        public abstract string DisplayText { get; }

        internal virtual bool IsDivider { get { return false; } }

        internal void RaiseClick() { if (OnClick != null) OnClick(this); }
    }

    public class SensePanelDividerItem : SensePanelItemBase
    {
        private readonly string text;
        public SensePanelDividerItem(string name, string text) { this.text = text; }
        public override string DisplayText { get { return text; } }
        internal override bool IsDivider { get { return true; } }
    }

    /// <summary>A scrolling vertical list; each item is a row, dividers included, numbered from 0.</summary>
    public class SenseListControl : Panel
    {
        private readonly List<SensePanelItemBase> items = new List<SensePanelItemBase>();

        public SenseListControl() { AutoScroll = true; }

        public bool IsMenuScrollType { get; set; }
        public bool IsSecondaryScrollType { get; set; }
        public int MinimumMovement { get; set; }
        public bool ShowScrollIndicator { get; set; }
        public float Springback { get; set; }
        public int ThreadSleep { get; set; }
        public int TopIndex { get; set; }
        public float Velocity { get; set; }

        public void BeginUpdate() { SuspendLayout(); }
        public void EndUpdate() { ResumeLayout(true); }

        public void Clear()
        {
            items.Clear();
            while (Controls.Count > 0) Controls[0].Dispose();
        }

        public void AddItem(SensePanelItemBase item)
        {
            item.Index = items.Count;
            items.Add(item);
            Control row;
            if (item.IsDivider)
                // A divider's text stays on one line, in a smaller font where it is wider than the row.
                row = new SenseHeaderControl { Height = 22, BackColor = Color.FromArgb(90, 90, 110), ForeColor = Color.White, Font = new Font(Font.FontFamily, 8f, FontStyle.Bold) };
            else
            {
                var button = new Button
                {
                    Height = 30,
                    TextAlign = ContentAlignment.MiddleLeft,
                    FlatStyle = FlatStyle.Flat,
                    TabStop = false,
                    BackColor = BackColor,
                    ForeColor = Color.Black,
                    Font = new Font(Font.FontFamily, 9f),
                };
                button.FlatAppearance.BorderSize = item.ShowSeparator ? 1 : 0;
                button.FlatAppearance.BorderColor = Color.Silver;
                button.Click += (s, e) => item.RaiseClick();
                row = button;
            }
            row.Text = item.DisplayText;
            row.Dock = DockStyle.Top;
            Controls.Add(row);
            row.BringToFront();
        }
    }

    /// <summary>A drop-down list of Items; SelectedValue and SelectedText come from the selected Item.</summary>
    public class SenseComboControl : ComboBox
    {
        public class Item
        {
            public Item(string text, object value) { Text = text; Value = value; }
            public string Text { get; private set; }
            public object Value { get; private set; }
            public override string ToString() { return Text; }
        }

        public SenseComboControl() { DropDownStyle = ComboBoxStyle.DropDownList; }

        public int MaxDropdowns
        {
            get { return MaxDropDownItems; }
            set { MaxDropDownItems = Math.Max(1, value); }
        }

        public new object SelectedValue
        {
            get { var item = SelectedItem as Item; return item == null ? null : item.Value; }
        }

        public new string SelectedText
        {
            get { var item = SelectedItem as Item; return item == null ? string.Empty : item.Text; }
        }
    }
}

namespace BribeRia.SenseSDK.DrawingCE
{
    public static class Resolution
    {
        /// <summary>Whether the screen is VGA-sized (480 by 640 or more).</summary>
        public static bool ScreenIsVGA
        {
            get
            {
                var size = Screen.PrimaryScreen.Bounds.Size;
                return Math.Min(size.Width, size.Height) >= 480;
            }
        }
    }
}

namespace BribeRia.SenseSDK.DrawingCE.SenseAPIs
{
    /// <summary>A modal message box. The affirmative button (OK or Yes) answers OK, the other Cancel.</summary>
    public static class SenseMessageBox
    {
        public static DialogResult Show(string text, string caption, SenseMessageBoxButtons buttons)
        {
            using (var form = new Form())
            {
                form.Name = "SenseMessageBox";
                form.Text = caption;
                form.FormBorderStyle = FormBorderStyle.FixedDialog;
                form.StartPosition = FormStartPosition.CenterScreen;
                form.ClientSize = new Size(230, 150);
                form.ControlBox = false;
                var title = new Label { Text = caption, Dock = DockStyle.Top, Height = 22, Font = new Font(form.Font, FontStyle.Bold), BackColor = Color.FromArgb(90, 90, 110), ForeColor = Color.White };
                var label = new Label { Text = text, Dock = DockStyle.Fill, Padding = new Padding(6) };
                var panel = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
                string[] names = buttons == SenseMessageBoxButtons.YesNo ? new[] { "Sí", "No" }
                    : buttons == SenseMessageBoxButtons.OKCancel ? new[] { "OK", "Cancelar" } : new[] { "OK" };
                for (int i = names.Length - 1; i >= 0; i--)
                {
                    var button = new Button { Text = names[i], DialogResult = i == 0 ? DialogResult.OK : DialogResult.Cancel };
                    panel.Controls.Add(button);
                    if (i == 0) form.AcceptButton = button; else form.CancelButton = button;
                }
                form.Controls.Add(label);
                form.Controls.Add(title);
                form.Controls.Add(panel);
                form.ActiveControl = (Button)form.AcceptButton;
                return form.ShowDialog();
            }
        }
    }
}
