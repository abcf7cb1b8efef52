using System;
using System.Diagnostics;
using System.IO;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Properties = Ribbon.Properties;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Get Updates: writes out the embedded web updater and starts it, as the update question at
    /// shutdown does when answered Yes.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public class ManualUpdatesCheck : IExternalCommand
    {
        private const string VersionYear = GARRILORRibbon.VersionYear;

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            StartWebUpdater();
            return Result.Succeeded;
        }

        /// <summary>
        /// Writes the updater exe to My Documents\RFTools Files\Updates when that is on drive C:, else to
        /// the temporary folder (either one when the other fails), and starts it.
        /// </summary>
        public static void StartWebUpdater() {
            string MyDocsDirectoryPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            try {
                string updateEXE = null;
                updateEXE = MyDocsDirectoryPath + @"\RFTools Files\Updates\" + VersionYear + "RFToolsWebUpdtr.exe";
                if (updateEXE.Contains("C:")) {
                    try {
                        File.WriteAllBytes(updateEXE, Properties.Resources._2020RFToolsWebUpdater);
                    } catch (Exception EX1) {
                        updateEXE = System.IO.Path.GetTempPath() + VersionYear + "RFToolsWebUpdtr.exe";
                        File.WriteAllBytes(updateEXE, Properties.Resources._2020RFToolsWebUpdater);
                    }
                } else {
                    //Copy Temp To Avoid Disabling In Policy Location Used By SecureSettings.ini File
                    try {
                        updateEXE = System.IO.Path.GetTempPath() + VersionYear + "RFToolsWebUpdtr.exe";
                        File.WriteAllBytes(updateEXE, Properties.Resources._2020RFToolsWebUpdater);
                    } catch (Exception EX1) {
                        updateEXE = MyDocsDirectoryPath + @"\RFTools Files\Updates\" + VersionYear + "RFToolsWebUpdtr.exe";
                        File.WriteAllBytes(updateEXE, Properties.Resources._2020RFToolsWebUpdater);
                    }
                }

                bool FtpMode = false;
                ProcessStartInfo info = new ProcessStartInfo();
                info.UseShellExecute = true;
                info.FileName = updateEXE;
                if (FtpMode == false) {
                    try {
                        System.Diagnostics.Process.Start(info);
                    } catch (Exception EX1) {
                        info.Verb = "";
                        System.Diagnostics.Process.Start(info);
                    }
                }
            } catch (System.Exception EX2) {
                if (EX2.Message.Contains("being used")) {
                } else {
                }
            }
        }
    }
}
