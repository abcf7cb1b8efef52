using System;
using Autodesk.Revit.UI;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Runs RF Automator after the RF Automation notice is accepted, as its ribbon button does: an
    /// event handler may not run a command itself, so it posts the button's command to Revit.
    /// </summary>
    public class StartRFAutomationHandler : IExternalEventHandler
    {
        public void Execute(UIApplication app) {
            app.PostCommand(RibbonCommand.LookupCommandId("Shared Tools", "RFAutomator"));
        }

        public string GetName() {
            return "Start RF Automation";
        }
    }

    /// <summary>
    /// Runs DraftXL after the DraftXL notice is accepted, by posting its ribbon button's command.
    /// </summary>
    public class OpenDraftXLHandler : IExternalEventHandler
    {
        public void Execute(UIApplication app) {
            app.PostCommand(RibbonCommand.LookupCommandId("Shared Tools", "DraftXL"));
        }

        public string GetName() {
            return "Open DraftXL";
        }
    }

    internal static class RibbonCommand
    {
        /// <summary>
        /// The command of a button on this add-in's tab, named as Revit names add-in buttons. The tab
        /// is named as CreateGARRILORRibbon names it from RFSettings.ini.
        /// </summary>
        public static RevitCommandId LookupCommandId(string PanelName, string ButtonName) {
            string RFSettingsFile = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\RFTools Files\RFSettings.ini";
            if (GARRILORRibbon.ReadValueFromIni("UseNetworkSettings", RFSettingsFile).ToLower() == "true") {
                RFSettingsFile = GARRILORRibbon.ReadValueFromIni("NetworkSettingsFilePath", RFSettingsFile);
            }
            string TabName = GARRILORRibbon.ReadValueFromIni("ToolBarName", RFSettingsFile);
            if (string.IsNullOrEmpty(TabName)) {
                TabName = "RF Tools";
            }
            return RevitCommandId.LookupCommandId("CustomCtrl_%CustomCtrl_%" + TabName + "%" + PanelName + "%" + ButtonName);
        }
    }
}
