/*
 * Drives the ribbon application through a scripted Revit host, calling its entry points as Revit
 * would. The constructor runs before every test, because xUnit builds a new instance per test. It
 * wipes and recreates the per-user tools folder and a temp models folder, clears the static
 * posted-command list, and builds the ControlledApplication that tests raise events on. Tests call
 * startup, initialization, document-open and shutdown, press buttons on the modeless notices these
 * open, and then run the ExternalEvent a button raised to see which command gets posted. Other
 * tests lay out DraftXL lists, ini files and share folders on disk, and script dialog answers with
 * DialogAnswerer, whose Seen list keeps each prompt shown.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Revit.GARRILOR;
using Xunit;

namespace RibbonTests
{
    /// <summary>The ribbon application, called as Revit calls it: its start, its event handlers and its shutdown.</summary>
    public class GARRILORRibbonTests
    {
        /// <summary>
        /// Per-user tools folder under the Personal folder; it is deleted and recreated for each
        /// test, so no settings, task list or open history carries over.
        /// </summary>
        private static readonly string RFToolsFiles = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "RFTools Files");
        private static readonly string SettingsFile = Path.Combine(RFToolsFiles, "RFSettings.ini");
        private static readonly string Models = Path.Combine(Path.GetTempPath(), "models");
        private readonly GARRILORRibbon ribbon = new GARRILORRibbon();
        /// <summary>
        /// Every test gets its own ribbon, app and controlled; app reports version "2020", and
        /// startup with a "2019" application fails.
        /// </summary>
        private readonly Application app = new Application("2020");
        private readonly ControlledApplication controlled;

        public GARRILORRibbonTests()
        {
            if (Directory.Exists(RFToolsFiles)) Directory.Delete(RFToolsFiles, true);
            if (Directory.Exists(Models)) Directory.Delete(Models, true);
            // The RFAutomation subfolder is created up front, since task lists and the open
            // history are written inside it.
            Directory.CreateDirectory(Path.Combine(RFToolsFiles, "RFAutomation"));
            Directory.CreateDirectory(Models);
            // PostedCommands is static, so without this a command posted by one test would make
            // Single() fail in the next.
            UIApplication.PostedCommands.Clear();
            controlled = new ControlledApplication(app);
        }

        /// <summary>
        /// Returns null when no notice of type T is open, which tests use to check that a notice
        /// closed or never appeared; it throws if two are open.
        /// </summary>
        private static T OpenNotice<T>() where T : Form => System.Windows.Forms.Application.OpenForms.OfType<T>().SingleOrDefault();

        private static void Press(Form notice, string buttonText)
        {
            // Single throws when no button, or more than one, carries that text, so a changed
            // caption fails here.
            notice.Controls.OfType<Button>().Single(b => b.Text == buttonText).PerformClick();
        }

        private void RunRaisedEvent(ExternalEvent raised)
        {
            // The click only raises the event; the handler runs here as Revit would run it later,
            // with a new UIApplication over the same app.
            Assert.True(raised.IsPending);
            raised.Handler.Execute(new UIApplication(app));
        }

        /// <summary>A model in its own folder, with a DraftXL list there of Excel files and their recorded times.</summary>
        private Document ModelWithDraftXLList(string folder, params (string excel, DateTime recorded)[] files)
        {
            Directory.CreateDirectory(folder);
            // Each line holds Excel path, sheet, view, range and recorded time, tab-separated; the
            // time format has no zero padding, and the list name carries the model name Tower.
            File.WriteAllLines(Path.Combine(folder, "DraftXLProjectFiles_Tower.txt"),
                files.Select(f => f.excel + "\tSheet1\tView1\tA1:D9\t" + f.recorded.ToString("yyyy_M_d_H_m_s")));
            // The model always sits at Models/Tower.rvt, whatever folder the list went into.
            return new Document(app, Path.Combine(Models, "Tower.rvt"));
        }

        [Fact]
        public void OnStartupRefusesAnotherRevitVersion()
        {
            var ui = new UIControlledApplication(new ControlledApplication(new Application("2019")));
            Assert.Equal(Result.Failed, ribbon.OnStartup(ui));
            Assert.Empty(ui.Tabs);
        }

        [Fact]
        public void OnStartupAfterTheInstallManagerIsGoneDeletesItsFilesBuildsNoRibbonAndRegistersTheHandlers()
        {
            // This settings line marks files as created by the install manager; startup then
            // deletes the settings file and the user add-in file and builds no tab.
            File.WriteAllText(SettingsFile, "[CreatedByInstallManager2020]=True\r\n");
            string userAddin = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Autodesk/Revit/Addins/2020/ContosoToolsForRevit2020.addin");
            Directory.CreateDirectory(Path.GetDirectoryName(userAddin));
            File.WriteAllText(userAddin, "<RevitAddIns/>");
            var ui = new UIControlledApplication(controlled);

            Assert.Equal(Result.Succeeded, ribbon.OnStartup(ui));
            Assert.False(File.Exists(SettingsFile));
            Assert.False(File.Exists(userAddin));
            Assert.Empty(ui.Tabs);
            // Nothing subscribes OnOpen by hand here, so the history file appearing shows that
            // OnStartup still registered the open handler.
            controlled.RaiseDocumentOpened(new Document(app, Path.Combine(Models, "Tower.rvt")));
            Assert.True(File.Exists(Path.Combine(RFToolsFiles, "RFAutomation", "ModelOpenHistory.txt")));
        }

        [Fact]
        public void AnRFAutomationTaskForThisRevitShowsTheNoticeAndStartingItPostsRFAutomator()
        {
            // Task line fields: task name, model, Revit year; year 2020 matches app.
            File.WriteAllText(Path.Combine(RFToolsFiles, "RFAutomation", "RFAutomationTaskList.txt"), "Nightly export\tTower.rvt\t2020\r\n");
            ribbon.OnApplicationInitialized(app, new ApplicationInitializedEventArgs());
            Press(OpenNotice<ModelessRFAutomationNotice>(), "Start RF Automator");

            // The press closes the notice, but nothing is posted until the raised event's handler
            // runs.
            Assert.Null(OpenNotice<ModelessRFAutomationNotice>());
            RunRaisedEvent(ribbon.ShouldStartRFAutomation);
            // The posted command id is the button's ribbon path, joined with percent signs.
            Assert.Equal("CustomCtrl_%CustomCtrl_%RF Tools%Shared Tools%RFAutomator", UIApplication.PostedCommands.Single().Name);
        }

        [Fact]
        public void AnRFAutomationTaskForAnotherYearShowsNoNotice()
        {
            // Year 2019 does not match app, so no notice opens and the event is never created.
            File.WriteAllText(Path.Combine(RFToolsFiles, "RFAutomation", "RFAutomationTaskList.txt"), "Nightly export\tTower.rvt\t2019\r\n");
            ribbon.OnApplicationInitialized(app, new ApplicationInitializedEventArgs());
            Assert.Null(OpenNotice<ModelessRFAutomationNotice>());
            Assert.Null(ribbon.ShouldStartRFAutomation);
        }

        [Fact]
        public void OpeningAModelAppendsItsLineToTheOpenHistory()
        {
            controlled.DocumentOpened += ribbon.OnOpen;
            controlled.RaiseDocumentOpened(new Document(app, Path.Combine(Models, "Tower.rvt")));
            controlled.RaiseDocumentOpened(new Document(app, Path.Combine(Models, "Annex.rvt")));
            // A document opened without a view still gets a history line.
            controlled.RaiseDocumentOpened(new Document(app, Path.Combine(Models, "Linked.rvt")), inView: false);

            // The history is UTF-16; lines follow open order, each holding file name, full path
            // and year between tabs.
            string[] history = File.ReadAllLines(Path.Combine(RFToolsFiles, "RFAutomation", "ModelOpenHistory.txt"), Encoding.Unicode);
            Assert.Equal(3, history.Length);
            Assert.Contains("\tTower.rvt\t" + Path.Combine(Models, "Tower.rvt") + "\t2020\t", history[0]);
            Assert.Contains("\tAnnex.rvt\t", history[1]);
            Assert.Contains("\tLinked.rvt\t", history[2]);
        }

        [Fact]
        public void ChangedExcelFilesAreThoseMissingOrNewerThanRecorded()
        {
            string excel = Path.Combine(Models, "Schedule.xlsx");
            File.WriteAllText(excel, "x");
            File.SetLastWriteTime(excel, new DateTime(2020, 5, 1, 12, 0, 0));
            string profileExcel = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Profile.xlsx");
            File.WriteAllText(profileExcel, "x");
            File.SetLastWriteTime(profileExcel, new DateTime(2020, 5, 1, 12, 0, 0));

            // Five cases: a listed file that is missing gives true; a write time after the
            // recorded one gives true; a recorded time after the write time gives false;
            // %UserProfile% is expanded and compared the same way; a model with no list gives
            // false. Each call overwrites the same list file.
            Assert.True(ribbon.CheckIfUpdatedExcelFilesExist(ModelWithDraftXLList(Models, (Path.Combine(Models, "Missing.xlsx"), new DateTime(2020, 1, 1)))));
            Assert.True(ribbon.CheckIfUpdatedExcelFilesExist(ModelWithDraftXLList(Models, (excel, new DateTime(2020, 4, 30)))));
            Assert.False(ribbon.CheckIfUpdatedExcelFilesExist(ModelWithDraftXLList(Models, (excel, new DateTime(2020, 5, 2)))));
            Assert.False(ribbon.CheckIfUpdatedExcelFilesExist(ModelWithDraftXLList(Models, ("%UserProfile%/Profile.xlsx", new DateTime(2020, 5, 2)))));
            Assert.False(ribbon.CheckIfUpdatedExcelFilesExist(new Document(app, Path.Combine(Models, "Other.rvt"))));
        }

        [Fact]
        public void TheDraftXLListIsReadFromTheSharedFilesPathInTheProjectsStorage()
        {
            string shared = Path.Combine(Models, "shared");
            Document model = ModelWithDraftXLList(shared, (Path.Combine(Models, "Missing.xlsx"), new DateTime(2020, 1, 1)));
            // A list in a subfolder is not found from the model's folder alone, so the missing
            // file goes unnoticed.
            Assert.False(ribbon.CheckIfUpdatedExcelFilesExist(model));

            // The first read above already put the schema in memory, as a second model's read finds it.
            Schema schema = Schema.Lookup(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD"));
            var entity = new Entity(schema);
            // With the stored path set, with a trailing slash, the list is read from that folder
            // and the missing file now yields true.
            entity.Set(schema.GetField("RFSharedFilesPath"), shared + "/");
            model.ProjectInformation.SetEntity(entity);
            Assert.True(ribbon.CheckIfUpdatedExcelFilesExist(model));
        }

        [Fact]
        public void AcceptingTheDraftXLNoticePostsDraftXL()
        {
            Document model = ModelWithDraftXLList(Models, (Path.Combine(Models, "Missing.xlsx"), new DateTime(2020, 1, 1)));
            controlled.DocumentOpened += ribbon.OnOpen;
            // The list names a missing Excel file, so opening the model shows the DraftXL notice.
            controlled.RaiseDocumentOpened(model);
            Press(OpenNotice<ModelessDraftXLNotice>(), "Open DraftXL");

            RunRaisedEvent(ribbon.ShouldOpenDraftXL);
            Assert.Equal("CustomCtrl_%CustomCtrl_%RF Tools%Shared Tools%DraftXL", UIApplication.PostedCommands.Single().Name);
        }

        [Fact]
        public void CheckRibbonUpdatesCopiesTheNetworkIniAndANewerUpdaterFromTheShare()
        {
            // The share \\files.example\... maps to /files.example/... here (MONO_IOMAP=all; CI runs as root).
            string share = "/files.example/Revit/Tools/AddIns/";
            // _Installer holds RFTools.ini, which names the per-year add-in folder; the 2020
            // folder holds the share's updater.
            Directory.CreateDirectory(share + "_Installer");
            Directory.CreateDirectory(share + "2020");
            string networkIni = "[2020AddinsNetworkPath]=" + share + "2020/\r\n";
            File.WriteAllText(share + "_Installer/RFTools.ini", networkIni);
            File.WriteAllText(share + "2020/UpdateUI2020.exe", "new");
            string localUpdater = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Autodesk/Revit/Addins/2020/ContosoToolsForRevit2020.bundle/Contents/UpdateUI2020.exe");
            Directory.CreateDirectory(Path.GetDirectoryName(localUpdater));
            File.WriteAllText(localUpdater, "old");
            // The local updater is dated before the share copy, so reading "new" afterwards shows
            // it was replaced.
            File.SetLastWriteTime(localUpdater, new DateTime(2019, 1, 1));
            Directory.CreateDirectory("C:/Revit/Common");
            try {
                ribbon.CheckRibbonUpdates();
                Assert.Equal(networkIni, File.ReadAllText(CommonRoutines.LocalRFToolsIni));
                // The copied ini now gives the network path: the 2020 folder joined with the dll
                // name.
                Assert.Equal(share + "2020/2020AddIns.dll", new CommonRoutines().GetNetworkPathForDll("2020AddIns.dll"));
                Assert.Equal("new", File.ReadAllText(localUpdater));
            } finally {
                // The share root is removed in finally, since the constructor never cleans it and
                // a failed assert would leave it behind.
                Directory.Delete("/files.example", true);
            }
        }

        /// <summary>
        /// Each call wraps the same controlled in a new UIControlledApplication; two calls in one
        /// test act as two sessions' shutdowns sharing the files on disk.
        /// </summary>
        private Result Shutdown() => ribbon.OnShutdown(new UIControlledApplication(controlled));

        [Fact]
        public void FirstShutdownCreatesTheUpdateIniAndYesWritesAndStartsTheUpdater()
        {
            string updater = Path.Combine(Path.GetTempPath(), "2020RFToolsWebUpdtr.exe");
            // Deleted first, so a matching file proves this shutdown wrote it.
            File.Delete(updater);
            // Answers each dialog in turn with the given buttons; with no update ini yet, the
            // first prompt offers new features and Yes accepts.
            using (var answerer = new DialogAnswerer("Yes"))
            {
                Assert.Equal(Result.Succeeded, Shutdown());
                Assert.StartsWith("RF Tools Update: New features", answerer.Seen.Single());
            }
            // The update ini is created with the ribbon at version 1.0.0.
            Assert.Equal("1.0.0", FileRoutines.GetValueFromUpdateIni("2020Ribbon", Path.Combine(RFToolsFiles, "Updates", "Updates2020.ini")));
            Assert.Equal(File.ReadAllBytes("../../../../out/2020RFToolsWebUpdater.exe"), File.ReadAllBytes(updater));
        }

        [Fact]
        public void AWebVersionWithATwoDigitPartIsNewerThanTheSameWithOneDigit()
        {
            // Offline, the web versions are the built-in ones: ParameterXfmr 1.0.0.12, AddIns 1.0.0.13 and so on.
            Directory.CreateDirectory(Path.Combine(RFToolsFiles, "Updates"));
            File.WriteAllLines(Path.Combine(RFToolsFiles, "Updates", "Updates2020.ini"), new[] { "[2020ParameterXfmr]=1.0.0.9", "[2020AddIns]=1.0.0.13", "[2020Bridge]=1.0.0.04", "[2020FormGraph]=1.0.0.01", "[2020Ribbon]=1.0.0.06" });
            // Both prompts are declined: the update, then skipping it.
            using (var answerer = new DialogAnswerer("No", "No"))
            {
                Assert.Equal(Result.Succeeded, Shutdown());
                Assert.StartsWith("RF Tools Update: New features", answerer.Seen.FirstOrDefault());
            }
        }

        [Fact]
        public void NoThenSkipRecordsTheVersionSetAndASkippedSetAsksNothing()
        {
            // No declines the update, Yes skips this version set, and OK closes the confirmation;
            // three dialogs in all.
            using (var answerer = new DialogAnswerer("No", "Yes", "OK"))
            {
                Assert.Equal(Result.Succeeded, Shutdown());
                Assert.Equal(3, answerer.Seen.Count);
            }
            // The skipped set is recorded in the settings file under 2020UpdateVersionToSkip.
            Assert.Equal("Temp", FileRoutines.GetValueFromUpdateIni("2020UpdateVersionToSkip", SettingsFile));
            // No answers scripted: with a set recorded as skipped, the second shutdown shows no
            // dialog.
            using (var answerer = new DialogAnswerer())
            {
                Assert.Equal(Result.Succeeded, Shutdown());
                Assert.Empty(answerer.Seen);
            }
        }
    }
}
