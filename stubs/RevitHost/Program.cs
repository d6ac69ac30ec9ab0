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
      // Revit raises Idling now and then while it waits for the user, never while a command runs.
      Application.Idle += (sender, e) => RaiseIdling(uiApplication);
      var idleTimer = new Timer { Interval = 250 };
      idleTimer.Start();
      UIDocument uiDocument = uiApplication.OpenAndActivateDocument(options.Model);
      uiDocument.Selection.SetElementIds(options.Select.Select(id => new ElementId(id)).ToList());
      Session.SetPickAnswers(options.Pick);

      UIControlledApplication controlled = Session.CreateControlledApplication(uiApplication);
      var applications = new List<IExternalApplication>();
      var commands = new List<CommandEntry>();
      string addinFolder = Path.Combine(Path.GetDirectoryName(typeof(Program).Assembly.Location), "Addins");
      // Add-in manifests are read only from an Addins folder beside the host executable, not from
      // the per-user and machine-wide add-in folders that Revit searches.
      foreach (string manifest in Directory.Exists(addinFolder) ? Directory.GetFiles(addinFolder, "*.addin") : new string[0])
      {
        LoadManifest(manifest, uiApplication, controlled, applications, commands);
      }
      foreach (PushButtonData button in Session.GetPushButtons(controlled))
      {
        // A button's command runs as its manifest entry, else as the application of its assembly.
        CommandEntry listed = commands.FirstOrDefault(c => c.ClassName == button.ClassName)
          ?? commands.FirstOrDefault(c => c.IsApplication && SamePath(c.AssemblyPath, button.AssemblyName));
        commands.RemoveAll(c => !c.IsApplication && c.ClassName == button.ClassName);
        commands.Add(new CommandEntry(button.Name, button.Text, button.AssemblyName, button.ClassName, listed?.AddInId ?? Guid.Empty));
      }
      commands.RemoveAll(c => c.IsApplication);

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
          RunOpenForms(uiApplication, idleTimer);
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
      Session.CloseActiveDocument(uiApplication);
      foreach (IExternalApplication application in applications)
      {
        application.OnShutdown(controlled);
      }
      return exitCode;
    }

    /// <summary>Reads a Revit add-in manifest: starts its applications and lists its commands.</summary>
    private static void LoadManifest(string manifest, UIApplication uiApplication, UIControlledApplication controlled, List<IExternalApplication> applications, List<CommandEntry> commands)
    {
      foreach (XElement addin in XDocument.Load(manifest).Root.Elements("AddIn"))
      {
        string assembly = (string)addin.Element("Assembly");
        if (!Path.IsPathRooted(assembly))
        {
          assembly = Path.Combine(Path.GetDirectoryName(manifest), assembly);
        }
        string className = (string)addin.Element("FullClassName");
        // A missing or unreadable AddInId becomes Guid.Empty here and the add-in still loads,
        // whereas Revit refuses a manifest entry without a valid AddInId.
        Guid addInId = Guid.TryParse((string)addin.Element("AddInId"), out Guid id) ? id : Guid.Empty;
        if ((string)addin.Attribute("Type") == "Application")
        {
          var application = (IExternalApplication)Assembly.LoadFrom(assembly).CreateInstance(className, false);
          Session.SetActiveAddInId(uiApplication, addInId);
          Result result = application.OnStartup(controlled);
          Console.WriteLine("Started " + (string)addin.Element("Name") + ": " + result);
          applications.Add(application);
          commands.Add(new CommandEntry(null, null, assembly, className, addInId) { IsApplication = true });
        }
        else
        {
          commands.Add(new CommandEntry(null, (string)addin.Element("Text"), assembly, className, addInId));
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
      commandRunning = true;
      try
      {
        Session.SetActiveAddInId(uiApplication, entry.AddInId);
        result = command.Execute(Session.CreateCommandData(uiApplication), ref message, elements);
      }
      catch (Exception e)
      {
        result = Result.Failed;
        message = e.ToString();
      }
      finally
      {
        commandRunning = false;
      }
      // The command's message is only printed to the console, and the element set is never shown.
      // Revit shows the message to the user and highlights the elements when a command returns
      // Failed or Cancelled.
      Console.WriteLine(entry.Name + ": " + result + (string.IsNullOrEmpty(message) ? "" : " - " + message));
      return result;
    }

    private static bool commandRunning;
    private static bool raisingIdling;

    /// <summary>Raises Idling while the host waits (not while a command runs, nor inside a handler).</summary>
    private static void RaiseIdling(UIApplication uiApplication)
    {
      if (commandRunning || raisingIdling)
      {
        return;
      }
      raisingIdling = true;
      try
      {
        Session.RaiseIdling(uiApplication);
      }
      catch (Exception e)
      {
        Console.WriteLine("Idling: " + e);
      }
      finally
      {
        raisingIdling = false;
      }
    }

    /// <summary>Keeps the message loop (and Idling) going while a command's modeless forms are open or
    /// an Idling handler may still show one; ends once no form has been open for four timer ticks.</summary>
    private static void RunOpenForms(UIApplication uiApplication, Timer idleTimer)
    {
      if (Application.OpenForms.Count == 0 && !Session.HasIdlingHandlers(uiApplication))
      {
        return;
      }
      var context = new ApplicationContext();
      int ticksWithoutForms = 0;
      EventHandler tick = (sender, e) =>
      {
        ticksWithoutForms = Application.OpenForms.Count == 0 ? ticksWithoutForms + 1 : 0;
        if (ticksWithoutForms >= 4)
        {
          context.ExitThread();
        }
      };
      idleTimer.Tick += tick;
      Application.Run(context);
      idleTimer.Tick -= tick;
    }

    private static bool SamePath(string a, string b)
    {
      return string.Equals(Path.GetFullPath(a), Path.GetFullPath(b), StringComparison.Ordinal);
    }
  }

  public class CommandEntry
  {
    public CommandEntry(string name, string text, string assemblyPath, string className, Guid addInId)
    {
      ClassName = className;
      Name = name ?? className.Substring(className.LastIndexOf('.') + 1);
      Text = text ?? Name;
      AssemblyPath = assemblyPath;
      AddInId = addInId;
    }

    /// <summary>The manifest's AddInId: Revit's ActiveAddInId while the command runs.</summary>
    public Guid AddInId { get; }
    public bool IsApplication { get; set; }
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
