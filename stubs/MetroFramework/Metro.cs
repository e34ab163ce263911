// Stand-in for the MetroFramework WinForms theme library (not served): the Metro controls the project uses,
// as plain WinForms controls carrying the Metro properties their designers set. No Metro theming is drawn.
using System.Drawing;
using System.Windows.Forms;

namespace MetroFramework
{
    public enum MetroColorStyle { Default, Black, White, Silver, Blue, Green, Lime, Teal, Orange, Brown, Pink, Magenta, Purple, Red, Yellow }
    public enum MetroThemeStyle { Default, Light, Dark }
    public enum MetroLabelSize { Small, Medium, Tall }

    /// <summary>Screen DPI read from a window: Dpi is the scale against 96 dots per inch.</summary>
    public static class DpiHelper
    {
        public static float DpiX = 96, DpiY = 96;
        public static double Dpi = 1;
        public static bool UseDpi;

        public static void GetDpi(Control control)
        {
            using (Graphics g = control.CreateGraphics())
            {
                DpiX = g.DpiX;
                DpiY = g.DpiY;
            }
            Dpi = DpiX / 96.0;
            UseDpi = DpiX != 96;
        }
    }
}

namespace MetroFramework.Controls
{
    public class MetroButton : Button
    {
        public bool Highlight { get; set; }
        public bool UseSelectable { get; set; }
        public MetroColorStyle Style { get; set; }
        public MetroThemeStyle Theme { get; set; }
    }

    public class MetroLabel : Label
    {
        public MetroLabelSize FontSize { get; set; }
        public bool UseSelectable { get; set; }
    }

    public class MetroCheckBox : CheckBox
    {
        public bool UseSelectable { get; set; }
    }

    public class MetroRadioButton : RadioButton
    {
        public bool UseSelectable { get; set; }
    }

    public class MetroComboBox : ComboBox
    {
        public bool UseSelectable { get; set; }
    }

    public class MetroTextBox : TextBox
    {
        private readonly MetroButton customButton = new MetroButton();
        public MetroButton CustomButton { get { return customButton; } }
        public bool UseSelectable { get; set; }
        public bool ShowClearButton { get; set; }
        public Color WaterMarkColor { get; set; }
        public Font WaterMarkFont { get; set; }

        // As on Windows, TextChanged only when the text changes (Mono's SelectedText = "" raises it on an empty box).
        private string m_lastText = "";
        protected override void OnTextChanged(System.EventArgs e)
        {
            if (Text == m_lastText) return;
            m_lastText = Text;
            base.OnTextChanged(e);
        }
    }
}

namespace MetroFramework.Drawing.Html
{
    public class HtmlToolTip : ToolTip
    {
    }
}
