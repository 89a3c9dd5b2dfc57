// Stand-in for Microsoft.WindowsCE.Forms' input modes. A desktop keyboard has no input mode to
// switch, so setting one does nothing here.
using System.Windows.Forms;

namespace Microsoft.WindowsCE.Forms
{
    public enum InputMode { Numeric = 4 }

    public static class InputModeEditor
    {
        public static void SetInputMode(Control control, InputMode mode) { }
    }
}
