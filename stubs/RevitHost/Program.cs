// The host example: a stand-in for Revit itself, which is not rebuilt here. It does Revit's part for
// the add-in on the Revit API stand-in: it loads the named assembly, creates the named command class
// and calls Execute as Revit does when the command's button is pressed, then prints the Result and
// the message.
//   RevitHost <assembly path> <full class name>
using System;
using System.Reflection;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.Error.WriteLine("usage: RevitHost <assembly path> <full class name>");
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
}
