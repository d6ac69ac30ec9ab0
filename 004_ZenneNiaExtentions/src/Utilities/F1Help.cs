using System.Windows.Forms;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// A form that opens the add-in's help on F1 or the caption's help button: it hands OpenHelp to its
    /// HelpRequested event.
    /// </summary>
    public interface F1Help
    {
        void OpenHelp(object sender, HelpEventArgs hlpevent);
    }
}
