using System;
using System.Diagnostics;
using System.Windows.Forms;

namespace ZenneNia.Extentions
{
    /// <summary>
    /// The main window of the program the add-in runs in, as the owner of the add-in's modeless forms;
    /// where the program shows no window of its own that Windows Forms knows (a host running one
    /// command), the open form the add-in showed first, else a hidden form of the add-in's own.
    /// </summary>
    public class FormWrapper : IWin32Window
    {
        private static Form _hiddenOwner;

        public IntPtr Handle
        {
            get
            {
                IntPtr handle = Process.GetCurrentProcess().MainWindowHandle;
                if (handle != IntPtr.Zero && Control.FromHandle(handle) != null)
                    return handle;
                foreach (Form form in Application.OpenForms)
                {
                    if (form.Visible)
                        return form.Handle;
                }
                if (_hiddenOwner == null || _hiddenOwner.IsDisposed)
                    _hiddenOwner = new Form { ShowInTaskbar = false };
                return _hiddenOwner.Handle;
            }
        }
    }
}
