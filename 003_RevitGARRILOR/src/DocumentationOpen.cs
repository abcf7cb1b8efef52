using System;
using System.Diagnostics;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Documentation: opens the help page beside 2020Ribbon.dll, the page that every button's
    /// contextual help names, with the system's handler for it.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public class DocumentationOpen : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            string HelpFile = typeof(DocumentationOpen).Assembly.Location.Replace(GARRILORRibbon.VersionYear + "Ribbon.dll", "Help/ContosoToolsForRevit2020Help.htm");
            ProcessStartInfo info = new ProcessStartInfo(HelpFile) { UseShellExecute = true };
            if (Environment.OSVersion.Platform == PlatformID.Unix) {
                // Mono's shell execute finds xdg-open, the desktop's handler, but then does not start
                // it (it reports the page as not executable), so there the page is handed to it directly.
                info = new ProcessStartInfo("xdg-open", "\"" + HelpFile + "\"") { UseShellExecute = false };
            }
            Process.Start(info);
            return Result.Succeeded;
        }
    }
}
