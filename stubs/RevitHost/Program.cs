// The host example: a stand-in for Revit itself, which is not rebuilt here. It does Revit's part for
// the add-in on the Revit API stand-in.
//   RevitHost <assembly path> <full class name>
//     runs a command as Revit does when its button is pressed: creates the class, calls Execute and
//     prints the Result and the message.
//   RevitHost --addin <manifest.addin> [--version <year>] [<model path> ...]
//     starts as Revit does: loads each application the manifest names and calls OnStartup (printing
//     its Result and the tab, panels and buttons it built), raises ApplicationInitialized, opens each
//     model (DocumentOpened), runs the handlers of raised external events while any window is open
//     (printing the commands they post), then calls OnShutdown. --version sets Revit's version (2020).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length >= 2 && args[0] == "--addin")
            return RunSession(args[1], args.Skip(2).ToList());
        if (args.Length != 2)
        {
            Console.Error.WriteLine("usage: RevitHost <assembly path> <full class name>\n       RevitHost --addin <manifest.addin> [--version <year>] [<model path> ...]");
            return 2;
        }
        var uiApp = new UIApplication(new Application("2020"));
        return RunCommand(uiApp, args[0], args[1]);
    }

    static int RunCommand(UIApplication uiApp, string assemblyPath, string className)
    {
        var command = (IExternalCommand)Assembly.LoadFrom(assemblyPath).CreateInstance(className);
        if (command == null)
        {
            Console.WriteLine("No class " + className + " in " + assemblyPath);
            return 1;
        }
        string message = "";
        try
        {
            var result = command.Execute(new ExternalCommandData { Application = uiApp }, ref message, new ElementSet());
            Console.WriteLine(className + " Result: " + result + (message == "" ? "" : ", message: " + message));
            return 0;
        }
        catch (Exception ex)
        {
            Console.WriteLine(className + " failed: " + ex);
            return 1;
        }
    }

    static int RunSession(string manifestPath, List<string> rest)
    {
        string version = "2020";
        int versionIndex = rest.IndexOf("--version");
        if (versionIndex >= 0)
        {
            version = rest[versionIndex + 1];
            rest.RemoveRange(versionIndex, 2);
        }
        var app = new Application(version);
        var uiApp = new UIApplication(app);
        var controlled = new ControlledApplication(app);
        var uiControlled = new UIControlledApplication(controlled);
        Console.WriteLine("Revit " + version);

        var applications = new List<IExternalApplication>();
        foreach (var addIn in XDocument.Load(manifestPath).Descendants("AddIn").Where(a => (string)a.Attribute("Type") == "Application"))
        {
            string assemblyPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(manifestPath)), (string)addIn.Element("Assembly"));
            var application = (IExternalApplication)Assembly.LoadFrom(assemblyPath).CreateInstance((string)addIn.Element("FullClassName"));
            applications.Add(application);
            Console.WriteLine("OnStartup " + addIn.Element("FullClassName").Value + ": " + application.OnStartup(uiControlled));
        }
        foreach (var tab in uiControlled.Tabs)
            foreach (var panel in tab.Value)
                Console.WriteLine("  " + tab.Key + " / " + panel.Name + ": " + string.Join(", ", panel.GetItems().Select(i => i.Name)));

        Console.WriteLine("ApplicationInitialized");
        controlled.RaiseApplicationInitialized();
        RunWhileWindowsAreOpen(uiApp);
        foreach (string modelPath in rest)
        {
            Console.WriteLine("DocumentOpened " + modelPath);
            controlled.RaiseDocumentOpened(new Document(app, Path.GetFullPath(modelPath)));
            RunWhileWindowsAreOpen(uiApp);
        }
        foreach (var application in applications)
            Console.WriteLine("OnShutdown: " + application.OnShutdown(uiControlled));
        return 0;
    }

    /// <summary>Revit's idle loop: runs raised external events until no add-in window is open.</summary>
    static void RunWhileWindowsAreOpen(UIApplication uiApp)
    {
        do
        {
            System.Windows.Forms.Application.DoEvents();
            foreach (var raised in ExternalEvent.Created.Where(e => e.IsPending))
            {
                raised.IsPending = false;
                Console.WriteLine("External event: " + raised.Handler.GetName());
                raised.Handler.Execute(uiApp);
            }
            foreach (var command in UIApplication.PostedCommands)
                Console.WriteLine("Posted command: " + command.Name);
            UIApplication.PostedCommands.Clear();
            System.Threading.Thread.Sleep(50);
        } while (System.Windows.Forms.Application.OpenForms.Count > 0);
    }
}
