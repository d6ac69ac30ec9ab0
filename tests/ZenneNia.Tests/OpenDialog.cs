using System;
using System.Linq;
using System.Windows.Forms;
using Xunit;

// Mono's Windows Forms is not safe for controls made on several threads at once: no test runs beside another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ZenneNia.Tests
{
  /// <summary>
  /// Tests that drive modal dialogs (or share the add-in's settings, schemas and user folders with them):
  /// Mono's Windows Forms serves one thread's dialogs at a time reliably, so they run alone.
  /// </summary>
  [CollectionDefinition("Dialogs", DisableParallelization = true)]
  public class DialogsCollection
  {
  }

  /// <summary>Answers the next modal dialog of a type that the test's own thread opens.</summary>
  internal static class OpenDialog
  {
    public static void Answer<T>(Action<T> answer) where T : Form
    {
      var timer = new Timer { Interval = 50 };
      timer.Tick += (s, e) =>
      {
        T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible && !f.InvokeRequired);
        if (form == null)
          return;
        timer.Stop();
        timer.Dispose();
        answer(form);
      };
      timer.Start();
    }
  }
}
