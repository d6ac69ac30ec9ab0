using System;
using System.Diagnostics;
using System.Windows.Forms;

namespace ZenneNia.Extentions
{
    /// <summary>
    /// The main window of the program the add-in runs in, as the owner of the add-in's modeless forms.
    /// </summary>
    public class FormWrapper : IWin32Window
    {
        public IntPtr Handle
        {
            get { return Process.GetCurrentProcess().MainWindowHandle; }
        }
    }
}
