using System;
using System.Diagnostics;
using System.Windows.Forms;

namespace ZenneNia.Extentions
{
    /// <summary>
    /// The main window of the program the add-in runs in, as the owner of the add-in's modeless forms.
    /// Where the process names no main window (Mono names none), a hidden window of the add-in stands
    /// for it, as an owner must be a window of the process's own.
    /// </summary>
    public class FormWrapper : IWin32Window
    {
        private static Form _hiddenOwner;

        public IntPtr Handle
        {
            get
            {
                IntPtr handle = Process.GetCurrentProcess().MainWindowHandle;
                if (handle != IntPtr.Zero)
                    return handle;
                if (_hiddenOwner == null || _hiddenOwner.IsDisposed)
                    _hiddenOwner = new Form { ShowInTaskbar = false };
                return _hiddenOwner.Handle;
            }
        }
    }
}
