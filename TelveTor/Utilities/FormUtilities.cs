using System.Linq;
using System.Windows.Forms;

namespace TelveTor.Utilities
{
    /// <summary>
    /// Finds the application's open forms by their Name.
    /// </summary>
    public static class FormUtilities
    {
        /// <summary>
        /// Brings an open form with this name to the front; false when none is open.
        /// </summary>
        public static bool CheckIfFormIsAlreadyOpenAndBringToFron(string formName)
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == formName);
            if (form == null)
                return false;
            if (form.WindowState == FormWindowState.Minimized)
                form.WindowState = FormWindowState.Normal;
            form.BringToFront();
            form.Activate();
            return true;
        }

        public static void CloseForm(string formName)
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Name == formName).ToList())
                form.Close();
        }
    }
}
