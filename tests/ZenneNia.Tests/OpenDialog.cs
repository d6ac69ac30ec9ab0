using System;
using System.Linq;
using System.Windows.Forms;

namespace ZenneNia.Tests
{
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
