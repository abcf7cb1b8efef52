using System.IO;
using System.Windows.Forms;
using Autodesk.Revit.UI;

namespace Revit.GARRILOR
{
    /// <summary>
    /// A notice that stays open beside Revit: its first button raises the ribbon's external event (so
    /// Revit runs the tool when it is ready) and closes; the second only closes.
    /// </summary>
    public class ModelessNotice : Form
    {
        protected ModelessNotice(string Title, string Message, string AcceptText, ExternalEvent EventToRaise) {
            Text = Title;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            StartPosition = FormStartPosition.Manual;
            TopMost = true;
            ClientSize = new System.Drawing.Size(340, 120);
            Label MessageLabel = new Label { Text = Message, Location = new System.Drawing.Point(10, 10), Size = new System.Drawing.Size(320, 65) };
            Button AcceptButtonControl = new Button { Text = AcceptText, Location = new System.Drawing.Point(110, 85), Width = 130 };
            Button CloseButton = new Button { Text = "Not Now", Location = new System.Drawing.Point(250, 85), Width = 80 };
            AcceptButtonControl.Click += (sender, e) => { EventToRaise.Raise(); Close(); };
            CloseButton.Click += (sender, e) => Close();
            Controls.AddRange(new Control[] { MessageLabel, AcceptButtonControl, CloseButton });
        }
    }

    /// <summary>Tells of an RF Automation task waiting for this Revit; Start raises ShouldStartRFAutomation.</summary>
    public class ModelessRFAutomationNotice : ModelessNotice
    {
        public ModelessRFAutomationNotice(GARRILORRibbon Ribbon, UIApplication uiApp)
            : base("RF Automation", "An RF Automation task is scheduled for Revit " + uiApp.Application.VersionNumber + ". Start RF Automator now?",
                   "Start RF Automator", Ribbon.ShouldStartRFAutomation) {
        }
    }

    /// <summary>Tells of changed Excel files behind this model's DraftXL views; Open raises ShouldOpenDraftXL.</summary>
    public class ModelessDraftXLNotice : ModelessNotice
    {
        public ModelessDraftXLNotice(GARRILORRibbon Ribbon, UIApplication uiApp)
            : base("DraftXL", "Excel files linked to DraftXL views in " + Path.GetFileName(uiApp.ActiveUIDocument.Document.PathName) + " have changed or are missing. Open DraftXL to update the views?",
                   "Open DraftXL", Ribbon.ShouldOpenDraftXL) {
        }
    }
}
