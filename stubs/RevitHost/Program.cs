// Host stand-in (not Revit): plays Revit's part for the add-in. It opens a model file, reads the
// add-in manifests in bin/Addins, starts each application, then runs a command or shows a main
// window with a button per ribbon command.
//   RevitHost.exe <model.xml> [--command <name>] [--select <ids>] [--pick <ids>] [--save <out.xml>]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;

namespace RevitHost
{
  public static class Program
  {
    [STAThread]
    public static int Main(string[] args)
    {
      Options options;
      try
      {
        options = Options.Parse(args);
      }
      catch (ArgumentException e)
      {
        Console.Error.WriteLine(e.Message);
        Console.Error.WriteLine("usage: RevitHost.exe <model.xml> [--command <name>] [--select <ids>] [--pick <ids>] [--save <out.xml>]");
        return 2;
      }

      Application.EnableVisualStyles();
      UIApplication uiApplication = Session.CreateApplication();
      UIDocument uiDocument = uiApplication.OpenAndActivateDocument(options.Model);
      uiDocument.Selection.SetElementIds(options.Select.Select(id => new ElementId(id)).ToList());
      Session.SetPickAnswers(options.Pick);

      UIControlledApplication controlled = Session.CreateControlledApplication(uiApplication);
      var applications = new List<IExternalApplication>();
      var commands = new List<CommandEntry>();
      string addinFolder = Path.Combine(Path.GetDirectoryName(typeof(Program).Assembly.Location), "Addins");
      foreach (string manifest in Directory.Exists(addinFolder) ? Directory.GetFiles(addinFolder, "*.addin") : new string[0])
      {
        LoadManifest(manifest, controlled, applications, commands);
      }
      foreach (PushButtonData button in Session.GetPushButtons(controlled))
      {
        commands.RemoveAll(c => c.ClassName == button.ClassName);
        commands.Add(new CommandEntry(button.Name, button.Text, button.AssemblyName, button.ClassName));
      }

      int exitCode = 0;
      if (options.Command != null)
      {
        CommandEntry entry = commands.FirstOrDefault(c => c.Matches(options.Command));
        if (entry == null)
        {
          Console.Error.WriteLine("No command named " + options.Command);
          exitCode = 2;
        }
        else
        {
          exitCode = Run(entry, uiApplication) == Result.Succeeded ? 0 : 1;
          RunOpenForms();
        }
      }
      else
      {
        Application.Run(new MainWindow(uiApplication, commands));
      }

      if (options.Save != null)
      {
        uiDocument.Document.SaveAs(options.Save);
        Console.WriteLine("Saved " + options.Save);
      }
      foreach (IExternalApplication application in applications)
      {
        application.OnShutdown(controlled);
      }
      return exitCode;
    }

    /// <summary>Reads a Revit add-in manifest: starts its applications and lists its commands.</summary>
    private static void LoadManifest(string manifest, UIControlledApplication controlled, List<IExternalApplication> applications, List<CommandEntry> commands)
    {
      foreach (XElement addin in XDocument.Load(manifest).Root.Elements("AddIn"))
      {
        string assembly = (string)addin.Element("Assembly");
        if (!Path.IsPathRooted(assembly))
        {
          assembly = Path.Combine(Path.GetDirectoryName(manifest), assembly);
        }
        string className = (string)addin.Element("FullClassName");
        if ((string)addin.Attribute("Type") == "Application")
        {
          var application = (IExternalApplication)Assembly.LoadFrom(assembly).CreateInstance(className, false);
          Result result = application.OnStartup(controlled);
          Console.WriteLine("Started " + (string)addin.Element("Name") + ": " + result);
          applications.Add(application);
        }
        else
        {
          commands.Add(new CommandEntry(null, (string)addin.Element("Text"), assembly, className));
        }
      }
    }

    /// <summary>Runs one command the way Revit does and prints its result and message.</summary>
    public static Result Run(CommandEntry entry, UIApplication uiApplication)
    {
      var command = (IExternalCommand)Assembly.LoadFrom(entry.AssemblyPath).CreateInstance(entry.ClassName, false);
      string message = "";
      var elements = new ElementSet();
      Result result;
      try
      {
        result = command.Execute(Session.CreateCommandData(uiApplication), ref message, elements);
      }
      catch (Exception e)
      {
        result = Result.Failed;
        message = e.ToString();
      }
      Console.WriteLine(entry.Name + ": " + result + (string.IsNullOrEmpty(message) ? "" : " - " + message));
      return result;
    }

    /// <summary>Keeps the message loop going while a command's modeless forms are open.</summary>
    private static void RunOpenForms()
    {
      if (Application.OpenForms.Count == 0)
      {
        return;
      }
      var context = new ApplicationContext();
      foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
      {
        form.FormClosed += (sender, e) =>
        {
          if (Application.OpenForms.Count == 0)
          {
            context.ExitThread();
          }
        };
      }
      Application.Run(context);
    }
  }

  public class CommandEntry
  {
    public CommandEntry(string name, string text, string assemblyPath, string className)
    {
      ClassName = className;
      Name = name ?? className.Substring(className.LastIndexOf('.') + 1);
      Text = text ?? Name;
      AssemblyPath = assemblyPath;
    }

    public string Name { get; }
    public string Text { get; }
    public string AssemblyPath { get; }
    public string ClassName { get; }

    public bool Matches(string name)
    {
      return name == Name || name == ClassName || name == ClassName.Substring(ClassName.LastIndexOf('.') + 1);
    }
  }

  internal class Options
  {
    public string Model;
    public string Command;
    public string Save;
    public List<int> Select = new List<int>();
    public List<int> Pick = new List<int>();

    public static Options Parse(string[] args)
    {
      var options = new Options();
      for (int i = 0; i < args.Length; i++)
      {
        string arg = args[i];
        if (!arg.StartsWith("--"))
        {
          options.Model = arg;
          continue;
        }
        if (i + 1 >= args.Length)
        {
          throw new ArgumentException(arg + " needs a value");
        }
        string value = args[++i];
        switch (arg)
        {
          case "--command": options.Command = value; break;
          case "--save": options.Save = value; break;
          case "--select": options.Select.AddRange(Ids(value)); break;
          case "--pick": options.Pick.AddRange(Ids(value)); break;
          default: throw new ArgumentException("unknown option " + arg);
        }
      }
      if (options.Model == null)
      {
        throw new ArgumentException("no model file given");
      }
      return options;
    }

    private static IEnumerable<int> Ids(string value)
    {
      return value.Split(new[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(int.Parse);
    }
  }

  /// <summary>The host's main window: a button per ribbon command and the results they print.</summary>
  internal class MainWindow : Form
  {
    public MainWindow(UIApplication uiApplication, IEnumerable<CommandEntry> commands)
    {
      Text = "RevitHost - " + uiApplication.ActiveUIDocument.Document.Title;
      Width = 640;
      Height = 420;
      var output = new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Vertical };
      var buttons = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
      foreach (CommandEntry command in commands)
      {
        var button = new Button { Text = command.Text.Replace("\n", " "), AutoSize = true, Tag = command };
        button.Click += (sender, e) =>
        {
          Result result = Program.Run(command, uiApplication);
          output.AppendText(command.Name + ": " + result + Environment.NewLine);
        };
        buttons.Controls.Add(button);
      }
      Controls.Add(output);
      Controls.Add(buttons);
    }
  }
}
