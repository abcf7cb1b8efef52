/*
 * Revit external application that builds a configurable ribbon tab at startup, watches application
 * start and document opens, and checks for add-in updates at shutdown. OnStartup either deletes
 * the settings ini and the per-user add-in manifest, or calls CreateGARRILORRibbon, which reads
 * ShowButton_* flags from "[Name]=value" lines through ReadValueFromIni and adds only the enabled
 * buttons. After startup, OnApplicationInitialized scans an automation task list and OnOpen logs
 * each opened model and compares Excel timestamps. Either can create an ExternalEvent in the
 * public fields and show a modeless notice that receives this instance, so the notice can raise
 * the event. OnShutdown compares installed and downloaded component versions, or calls
 * CheckRibbonUpdates to compare file times on a network share when the user's domain matches a
 * fixed marker.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.IO;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Properties = Ribbon.Properties;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Manual transaction and regeneration modes mean that any code run under this class that
    /// changes a model must open and commit its own Transaction; journaling uses the command data.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]

    public class GARRILORRibbon : IExternalApplication
    {
        /// <summary>
        /// Revit major version this build targets. OnStartup and CreateGARRILORRibbon compare it
        /// with the running Revit's VersionNumber, and it is spliced into installer and manifest
        /// paths, ini keys such as "2020Ribbon", update file names and the assembly file name
        /// swapped by Replace. Literal "2020" strings elsewhere (the skip key, the updated-bridge
        /// paths, the help file and everything in CheckRibbonUpdates) do not follow a change to
        /// this constant.
        /// </summary>
        public const string VersionYear = "2020";
        /// <summary>
        /// Null until OnOpen finds an updated Excel list for an opened model; each such open
        /// replaces it with a new ExternalEvent around an OpenDraftXLHandler. The
        /// ModelessDraftXLNotice gets this instance so it can raise the event, which runs the
        /// handler in Revit's API context even though the form is modeless.
        /// </summary>
        public ExternalEvent ShouldOpenDraftXL = null;
        /// <summary>
        /// Set once in OnApplicationInitialized when the task list holds an entry for the running
        /// Revit version, and read through this instance by ModelessRFAutomationNotice to raise
        /// StartRFAutomationHandler in API context.
        /// </summary>
        public ExternalEvent ShouldStartRFAutomation = null;
        #region Get Window Name via Win API
        /// <summary>
        /// Win32 imports that GetActiveWindowTitle combines: the foreground window handle, then its
        /// caption copied into a caller-supplied buffer.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern IntPtr GetForegroundWindow();
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern int GetWindowText(IntPtr hWnd,
            System.Text.StringBuilder text, int count);

        /// <summary>
        /// Return string value active window name from API
        /// </summary>
        /// <returns>Window Name</returns>
        private string GetActiveWindowTitle()
        {
            // Starts as IntPtr.Zero and is overwritten by the foreground window, which can itself
            // be zero when no window has focus; GetWindowText then copies nothing.
            IntPtr hWnd = IntPtr.Zero;
            // The buffer capacity and the count passed to GetWindowText must agree; titles longer
            // than 255 characters come back cut short, since one slot is kept for the terminator.
            System.Text.StringBuilder text = new System.Text.StringBuilder(256);

            hWnd = GetForegroundWindow();

            // GetWindowText returns the number of characters copied, so zero covers both an empty
            // caption and a failed call.
            if (GetWindowText(hWnd, text, 256) > 0)
            {
                return text.ToString();
            }

            // Callers get null rather than an empty string when no title could be read.
            return null;
        }
        #endregion

        /// <summary>
        /// Revit calls this once while loading the add-in. Every path that does not throw
        /// subscribes both events and returns Succeeded, except a version mismatch, which returns
        /// Failed before any event is hooked. Any exception is shown in a message box and turns
        /// into Failed.
        /// </summary>
        public Autodesk.Revit.UI.Result OnStartup(UIControlledApplication application) {
            try {
                string MyInstaller;
                // Kept so both version checks and the event hookups use the same controlled
                // application object.
                var ControlledApplication = application.ControlledApplication;
   
                // With VersionYear "2020" this resolves under CommonApplicationData to
                // ...\ApplicationPlugins\ContosoToolsInstallManager2020.bundle\ContosoToolsInstallManager2020.addin.
                // Its absence is half of the cleanup test on the next lines.
                MyInstaller = AppDataPath + @"\Autodesk\ApplicationPlugins\ContosoToolsInstallManager" + VersionYear + ".bundle\\ContosoToolsInstallManager" + VersionYear + ".addin";
                // Same settings ini that CreateGARRILORRibbon reads, located in Documents\RFTools
                // Files.
                string RFSettingsFile = MyDocsPath + @"\RFTools Files\RFSettings.ini";
                // Cleanup runs only when the manifest is missing and the settings ini holds the
                // string "True" for CreatedByInstallManager<year>. In that branch no ribbon is
                // built, yet events are still hooked and Succeeded is returned.
                if (File.Exists(MyInstaller) == false && FileRoutines.GetValueFromUpdateIni("CreatedByInstallManager" + VersionYear, RFSettingsFile) == "True") {
                    // Failures while deleting are swallowed so that startup carries on with the
                    // event hookups below.
                    try {
                        System.IO.File.Delete(RFSettingsFile);
                        // Per-user manifest in roaming AppData under Autodesk\Revit\Addins\<year>;
                        // it is deleted together with the settings file.
                        string MyUserAddin = UserAppDataPath + @"\Autodesk\Revit\Addins\" + VersionYear + @"\ContosoToolsForRevit" + VersionYear + ".addin";
                        if (File.Exists(MyUserAddin)) {
                            File.Delete(MyUserAddin);
                        }
                    } catch (Exception) { }
                } else {

                    // VersionNumber is a string such as "2020"; any other value stops startup here
                    // with Failed and leaves both events unsubscribed.
                    if (ControlledApplication.VersionNumber.ToString() != VersionYear) {
                        return Autodesk.Revit.UI.Result.Failed;
                    }

                    // Builds the tab, its panels and buttons from the settings ini;
                    // CreateGARRILORRibbon repeats the version check and returns without building
                    // on a mismatch.
                    CreateGARRILORRibbon(application);   // Call the common ribbon code

                }
                // OnOpen then runs for every document Revit opens in this session, and
                // OnApplicationInitialized runs once when Revit finishes starting.
                if (ControlledApplication != null) {
                    ControlledApplication.DocumentOpened += OnOpen;
                    ControlledApplication.ApplicationInitialized += OnApplicationInitialized;
                }
                return Result.Succeeded;
            } catch (Exception EX1) {
                // The full exception text, stack included, is shown before Revit is told that
                // startup failed.
                System.Windows.Forms.MessageBox.Show(EX1.ToString(), "Ribbon");
                return Result.Failed;
            }
        }

        /// <summary>
        /// The sender is the Revit Application object; it is wrapped in a UIApplication so the
        /// notice form can be given UI access.
        /// </summary>
        public void OnApplicationInitialized(object obj, Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs args) {
            Autodesk.Revit.ApplicationServices.Application app = obj as Autodesk.Revit.ApplicationServices.Application;
            UIApplication uiApp = new UIApplication(app);

            // Check for startup task
            string MyDocsDirectoryPath = null;
            // Documents folder of the current Windows user; the task list lives under RFTools
            // Files\RFAutomation in it.
            MyDocsDirectoryPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
            string AutomationTaskFile = MyDocsDirectoryPath + @"\RFTools Files\RFAutomation\RFAutomationTaskList.txt";
            // Without the task list nothing happens, so ShouldStartRFAutomation stays null.
            if (System.IO.File.Exists(AutomationTaskFile)) {
                bool AutomationTaskFoundThisYear = false;
                // Each line is split on tabs and only its third field is read; it must equal the
                // running version string for a task to count.
                string[] Lines = System.IO.File.ReadAllLines(AutomationTaskFile);
                foreach (string Line in Lines) {
                    string[] LineParameters = Line.Split('\t');
                    string MyAutoYear = "";

                    try {
                        // Lines with fewer than three fields keep an empty year, which never
                        // equals a version number. Example: "a\tb\t2020" in Revit 2020 matches,
                        // "a\tb" does not.
                        if (LineParameters.Length > 2) {
                            MyAutoYear = LineParameters[2];
                        }
                        // The first matching line ends the scan, so one notice at most is shown
                        // however many lines match.
                        if (MyAutoYear == app.VersionNumber.ToString()) {
                            AutomationTaskFoundThisYear = true;
                            break;
                        }
                    } catch (Exception EX1) { }
                }
                // The handler and its ExternalEvent are created here, in a Revit event callback,
                // so the modeless notice can later raise the event.
                if (AutomationTaskFoundThisYear) {
                    StartRFAutomationHandler StartRFAutomationAfterOpen = new StartRFAutomationHandler();
                    ShouldStartRFAutomation = ExternalEvent.Create(StartRFAutomationAfterOpen);

                    //Place and display notice
                    //---------------------------
                    ModelessRFAutomationNotice frm = new ModelessRFAutomationNotice(this, uiApp);
                    //Find the working area (show your window on the center of it)
                    System.Drawing.Rectangle workingArea = Screen.GetWorkingArea(frm);
                    //Place it
                    frm.Location = new System.Drawing.Point(workingArea.Right / 2 - (frm.Size.Width / 2), workingArea.Bottom / 2 - (frm.Size.Height / 2));
                    // Show rather than ShowDialog, so Revit stays usable while the notice is open.
                    frm.Show();
                    //---------------------------
                }
            }

        }

        /// <summary>
        /// Runs on every document open. It first appends a tab-separated line to
        /// ModelOpenHistory.txt, with any failure swallowed, and then asks
        /// CheckIfUpdatedExcelFilesExist whether to show the DraftXL notice.
        /// </summary>
        public void OnOpen(object obj, Autodesk.Revit.DB.Events.DocumentOpenedEventArgs args) {

            Autodesk.Revit.ApplicationServices.Application app = obj as Autodesk.Revit.ApplicationServices.Application;

            // Built from the sender only so the DraftXL notice can be given a UIApplication.
            UIApplication uiApp = new UIApplication(app);
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            // The event's document, not the active UI document, is the one logged and checked
            // below.
            Document ActiveDocument = args.Document;

            try {

                // Fixed to true, so the tracking block below always runs.
                bool IsServerBased = true;
                if (IsServerBased) {
                    try {
                        ModelPath MyCentralModelPath = null;
                        ModelPath MyC2CFilePath = null;
                        // Only workshared documents have a central path; cloud models also have a
                        // cloud path read here.
                        if (ActiveDocument.IsWorkshared) {
                            MyCentralModelPath = ActiveDocument.GetWorksharingCentralModelPath();
                            if (ActiveDocument.IsModelInCloud) {
                                MyC2CFilePath = ActiveDocument.GetCloudModelPath();
                            }
                        }

                        string PathToCheckA = "";
                        string ProjectGUID = "";
                        string ModelGUID = "";
                        string Region = "";
                        // The Autodesk login id names the per-user subfolder of the collaboration
                        // cache built on the next lines.
                        string MyUserID = ActiveDocument.Application.LoginUserId.ToString();
                        string CacheFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                        // Example shape: LocalAppData\Autodesk\Revit\Autodesk Revit
                        // 2020\CollaborationCache\<login id>\.
                        CacheFolderPath = CacheFolderPath + @"\Autodesk\Revit\Autodesk Revit " + ActiveDocument.Application.VersionNumber + @"\CollaborationCache\" + MyUserID + @"\";
                        bool ServerBasedC2CFound = false;
                        // A server-based central path gives its project and model GUIDs, which
                        // fill two history fields and build a cache path of <cache>\<project
                        // GUID>\<model GUID>.rvt. Any other case uses the document's own path.
                        if ((MyCentralModelPath != null)) {
                            if ((MyCentralModelPath.ServerPath)) {
                                ServerBasedC2CFound = true;
                                ProjectGUID = MyCentralModelPath.GetProjectGUID().ToString();
                                ModelGUID = MyCentralModelPath.GetModelGUID().ToString();
                                Region = "";
                                PathToCheckA = CacheFolderPath + ProjectGUID + @"\" + ModelGUID + ".rvt";

                            } else {
                                PathToCheckA = ActiveDocument.PathName;
                            }
                        } else {
                            PathToCheckA = ActiveDocument.PathName;
                        }
                        string ModelPathString = null;
                        // The logged path is the user-visible central path for workshared models,
                        // otherwise the document's PathName; the null test after the brace is a
                        // separate statement that applies in both cases.
                        if (ActiveDocument.IsWorkshared) {
                            if (ActiveDocument.GetWorksharingCentralModelPath() != null)
                                ModelPathString = ModelPathUtils.ConvertModelPathToUserVisiblePath(ActiveDocument.GetWorksharingCentralModelPath());
                        } if (ModelPathString == null)
                            ModelPathString = ActiveDocument.PathName;

                        // A document never saved has an empty PathName, so its file name is empty
                        // and the history line below is skipped.
                        string ModelNameToLoad = "";
                        if (ModelPathString != null)
                            ModelNameToLoad = Path.GetFileName(ModelPathString);

                        //Start File (Model) Tracking
                        //------------------------

                        //Create folder for RFTools files
                        string MyDocsFolder = null;
                        MyDocsFolder = MyDocsPath + @"\RFTools Files\RFAutomation\";
                        // CreateDirectory does nothing when the folder already exists, so it is
                        // harmless on every open.
                        System.IO.Directory.CreateDirectory(MyDocsFolder);

                        string FileName = MyDocsFolder + "ModelOpenHistory.txt";

                        // Uses the current culture's date format, so the first field's text
                        // depends on regional settings.
                        string NowString = System.DateTime.Now.ToString();
                        // ComputerName holds the Windows user name, while MachineName below holds
                        // the computer name.
                        string ComputerName = System.Environment.UserName;
                        string RevitYear = app.VersionNumber;
                        string RevitBuild = app.VersionBuild;
                        string MachineName = System.Environment.MachineName;
                        string RevitUserName = app.Username;

                        if (ModelNameToLoad != "") {
                            // Writes eleven tab-separated fields in UTF-16: time, model file name,
                            // full path, Revit version, project GUID, model GUID, region (always
                            // empty here), build, machine name, Revit user name and Windows user
                            // name. GUID fields are empty unless the central path is server-based.
                            File.AppendAllText(FileName, NowString + "\t" + ModelNameToLoad + "\t" + ModelPathString + "\t" + RevitYear + "\t" + ProjectGUID + "\t" + ModelGUID + "\t" + Region + "\t" + RevitBuild + "\t" + MachineName + "\t" + RevitUserName + "\t" + ComputerName + System.Environment.NewLine, Encoding.Unicode);
                        }

                        //End File (Model) Tracking
                        //-------------------------

                    } catch (Exception EX1) {
                        // Tracking errors are discarded so that a logging failure never stops the
                        // DraftXL check below.
                        string ErrMsg = "";
                    }
                }
            } catch (Exception EX2) {
                string ErrMsg = "";
            }

            bool ShouldOpenDraftXLAfterOpen = false;
            // Runs outside the tracking try blocks, so it happens even when logging failed.
            ShouldOpenDraftXLAfterOpen = CheckIfUpdatedExcelFilesExist(ActiveDocument);
            if (ShouldOpenDraftXLAfterOpen) {
                OpenDraftXLHandler OpenDraftXLAfterOpen = new OpenDraftXLHandler();
                // Replaces any event created by an earlier open, so ShouldOpenDraftXL always
                // refers to the most recent qualifying document.
                ShouldOpenDraftXL = ExternalEvent.Create(OpenDraftXLAfterOpen);

                //Place and display notice
                //---------------------------
                ModelessDraftXLNotice frm = new ModelessDraftXLNotice(this, uiApp);
                //Find the working area (show your window in the lower right corner of it)
                System.Drawing.Rectangle workingArea = Screen.GetWorkingArea(frm);
                //Place it
                frm.Location = new System.Drawing.Point(workingArea.Right - frm.Size.Width, workingArea.Bottom - frm.Size.Height);
                frm.Show();
                //---------------------------
            }
        }

        /// <summary>
        /// Returns true on the first list line whose Excel file is missing or whose file on disk
        /// was written after the time recorded in that line. It returns false when there is no list
        /// path, no list file or no such line.
        /// </summary>
        public bool CheckIfUpdatedExcelFilesExist(Document MyDoc) {

            // GetDraftXLFilePath returns an empty string when the folder it needs does not exist;
            // both empty and null mean there is nothing to check.
            string MyFilePath = GetDraftXLFilePath(MyDoc);
            if (MyFilePath == null) {
                return false;
            } else if (MyFilePath == "") {
                return false;
            } else {
                if (File.Exists(MyFilePath)) {
                    string[] Lines = File.ReadAllLines(MyFilePath);
                    foreach (string Line in Lines) {
                        // Field 0 is the Excel path and field 4 the recorded save time; Split
                        // always yields at least one element, so field 0 is always present.
                        string[] LineParameters = Line.Split('\t');
                        string MyExcelPath = LineParameters[0];
                        string MyFileInfo = "";
                        // A line with fewer than five fields leaves the time empty; the parse
                        // below then fails and the catch skips that line.
                        try { MyFileInfo = LineParameters[4]; } catch (Exception EX1) { }
                        string MyRequest = "";
                        string GoodExcelPath = MyExcelPath;
                        // A leading %UserProfile% token is replaced with the current user's
                        // profile folder, so one list can serve several users.
                        if (MyExcelPath.StartsWith("%UserProfile%")) {
                            string UserProfilePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile);
                            GoodExcelPath = MyExcelPath.Replace("%UserProfile%", UserProfilePath);
                        }
                        // A missing Excel file counts as updated. A blank line gives an empty
                        // path, which File.Exists also reports as missing, so it too returns true.
                        if (!File.Exists(GoodExcelPath)) return true;

                        try {
                            FileInfo MyFileInfoToCompare = new FileInfo(GoodExcelPath);
                            DateTime MyDateTimeDisk = MyFileInfoToCompare.LastWriteTime;
                            // The recorded time is six underscore-separated integers in the order
                            // year, month, day, hour, minute, second. Fewer parts, non-numeric
                            // parts or out-of-range values throw and are caught below.
                            string[] FileInfoInfo = MyFileInfo.Split('_');
                            string MyFileYear = FileInfoInfo[0];
                            string MyFileMonth = FileInfoInfo[1];
                            string MyFileDay = FileInfoInfo[2];
                            string MyFileHour = FileInfoInfo[3];
                            string MyFileMinute = FileInfoInfo[4];
                            string MyFileSecond = FileInfoInfo[5];
                            DateTime MyDateTimeFromFile = new DateTime(System.Convert.ToInt32(MyFileYear), System.Convert.ToInt32(MyFileMonth), System.Convert.ToInt32(MyFileDay), System.Convert.ToInt32(MyFileHour), System.Convert.ToInt32(MyFileMinute), System.Convert.ToInt32(MyFileSecond));
                            // Compare gives -1 when the recorded time is earlier than the file's
                            // last write time. Example: a file saved one second after its recorded
                            // time returns true; an equal or later recorded time moves on to the
                            // next line.
                            switch (System.DateTime.Compare(MyDateTimeFromFile, MyDateTimeDisk)) {
                                case -1:
                                    return true;
                                case 1:
                                    break;
                                case 0:
                                    break;
                            }
                        } catch (Exception EX1) {
                            string MyResult = "Unknown";
                        }
                    }
                } else {
                    return false;
                }
                // Reached when every line was unchanged or unparsable.
                return false;
            }
        }

        /// <summary>
        /// Builds "&lt;folder&gt;\DraftXLProjectFiles_&lt;model name&gt;.txt". The folder defaults
        /// to the model's own folder and is overridden by a path stored in extensible storage on
        /// ProjectInformation. Example: central path C:\Proj\Model.rvt with no stored path gives
        /// C:\Proj\DraftXLProjectFiles_Model.txt. An empty string is returned when the chosen
        /// folder does not exist.
        /// </summary>
        private string GetDraftXLFilePath(Document MyDoc) {
            string MyPath;
            string MyCentralModelPathString = null;

            string ModelPath;
            // Workshared models are keyed by their central file, so every local copy of one
            // central resolves to the same list.
            if (MyDoc.IsWorkshared) {
                Autodesk.Revit.DB.ModelPath MyCentralModelPath = MyDoc.GetWorksharingCentralModelPath();
                if (MyCentralModelPath != null) {
                    MyCentralModelPathString = ModelPathUtils.ConvertModelPathToUserVisiblePath(MyCentralModelPath);

                }
            }
            ModelPath = MyDoc.PathName;
            string RevitPath = "";
            if (MyCentralModelPathString != null) {
                RevitPath = MyCentralModelPathString;
            } else {
                RevitPath = ModelPath;
            }
            string ModelPathString = "";
            ModelPathString = System.IO.Path.GetFileName(RevitPath);
            // Drops the last four characters, meant for a ".rvt" style extension: "Model.rvt" (9
            // characters) becomes "Model". Names of four characters or fewer are kept whole.
            if (ModelPathString.Length > 4) {
                ModelPathString = ModelPathString.Substring(0, ModelPathString.Length - 4);
            }
            string ModelBackupFolder = "";
            ModelBackupFolder = Path.GetDirectoryName(RevitPath);
            // Guarantees a trailing backslash, since the list file name is appended directly.
            if (Microsoft.VisualBasic.Strings.Right(ModelBackupFolder, 1) != "\\") ModelBackupFolder += "\\";
            string SchemaModelFolder = "";
            try {
                // The schema has a fixed GUID, public read, vendor-only write and a single string
                // field RFSharedFilesPath. The field name and GUID must match whatever wrote the
                // data, or nothing is found.
                SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD"));
                schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
                schemaBuilder.SetWriteAccessLevel(AccessLevel.Vendor);
                schemaBuilder.SetVendorId("RUSH");
                FieldBuilder fieldBuilder_value = schemaBuilder.AddSimpleField("RFSharedFilesPath", typeof(string));
                schemaBuilder.SetSchemaName("RFProjects");
                // Lookup returns the schema if it is already registered in this session; Finish
                // registers it only when it is not, so repeated opens reuse one schema.
                Schema MySchema = Schema.Lookup(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD")) ?? schemaBuilder.Finish();
                // read element from Revit document and CHECK Get if entity is exists for schema or not. 
                // if entity is exist the get value of string field 
                var MyEntity = new Entity(MySchema);
                // simple feild  of the schema 
                Autodesk.Revit.DB.ExtensibleStorage.Field myField = MySchema.GetField("RFSharedFilesPath");
                // When ProjectInformation holds no entity for this schema, the returned entity has
                // no schema and the default folder is kept.
                Entity entity = MyDoc.ProjectInformation.GetEntity(MySchema);
                if (entity != null) {
                    if (entity.Schema != null) {
                        try {
                            SchemaModelFolder = entity.Get<string>(myField);
                            // The stored path may start with %UserProfile%, which is expanded like
                            // the Excel paths in CheckIfUpdatedExcelFilesExist.
                            if (SchemaModelFolder.StartsWith("%UserProfile%")) {
                                string UserProfilePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile);
                                SchemaModelFolder = SchemaModelFolder.Replace("%UserProfile%", UserProfilePath);
                            }
                            // The stored folder takes priority over the model's own folder and
                            // also gets a trailing backslash.
                            ModelBackupFolder = SchemaModelFolder;
                            if (Microsoft.VisualBasic.Strings.Right(ModelBackupFolder, 1) != "\\") ModelBackupFolder += "\\";
                        } catch (Exception EX1) {
                        }
                    }
                }
            } catch (Exception EX1) {
            }
            // Reading the field may leave null; it is normalised to an empty string before the
            // checks below.
            if (SchemaModelFolder == null) SchemaModelFolder = "";

            if (SchemaModelFolder == "") {
                //Currently will fail if shared files path not set
                if (!Directory.Exists(ModelBackupFolder)) {
                    return "";
                }
            }
            // Whichever folder was chosen must exist, otherwise the empty string tells callers
            // there is no list.
            if (!Directory.Exists(ModelBackupFolder)) {
                return "";
            }
            MyPath = ModelBackupFolder + @"DraftXLProjectFiles_" + ModelPathString + @".txt";
            return MyPath;
        }

        /// <summary>
        /// Runs when Revit closes the add-in. Users whose domain name contains a fixed marker go
        /// through CheckRibbonUpdates. All others compare versions from a local ini with a
        /// downloaded one and may be offered an update. It always returns Succeeded.
        /// </summary>
        public Autodesk.Revit.UI.Result OnShutdown(UIControlledApplication application) {
            int UpdateCheckResult = 1;

            // The domain test is a substring match on the upper-cased domain name.
            if (System.Environment.UserDomainName.ToUpper().Contains("EXAMPLECORP2")) {
                CheckRibbonUpdates();
            } else {
                string MyDocsDirectoryPath = null;
                MyDocsDirectoryPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

                string MyParameterTransformerVersion = null;
                string MyAddInManagerVersion = null;
                string MyBridgeVersion = null;
                string MyFormGraphVersion = null;
                string MyRibbonVersion = null;

                string MyParameterTransformerWebVersion = null;
                string MyAddInManagerWebVersion = null;
                string MyBridgeWebVersion = null;
                string MyFormGraphWebVersion = null;
                string MyRibbonWebVersion = null;

                string MyUpdatesFolder = null;
                MyUpdatesFolder = MyDocsDirectoryPath + @"\RFTools Files\Updates\";                
                System.IO.Directory.CreateDirectory(MyUpdatesFolder);
                string UpdateFile = null;
                // Per-year file of installed component versions, e.g. Updates2020.ini in
                // Documents\RFTools Files\Updates.
                UpdateFile = MyUpdatesFolder + "Updates" + VersionYear +  ".ini";
                // Both branches read the same five keys from the same path; when the file is
                // missing, FileRoutines.CreateNewUpdateIni is called first.
                if (File.Exists(UpdateFile)) {
                    MyParameterTransformerVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "ParameterXfmr", UpdateFile);
                    MyAddInManagerVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "AddIns", UpdateFile);
                    MyBridgeVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Bridge", UpdateFile);
                    MyFormGraphVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "FormGraph", UpdateFile);
                    MyRibbonVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Ribbon", UpdateFile);
                } else {
                    FileRoutines.CreateNewUpdateIni();
                    MyParameterTransformerVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "ParameterXfmr", UpdateFile);
                    MyAddInManagerVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "AddIns", UpdateFile);
                    MyBridgeVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Bridge", UpdateFile);
                    MyFormGraphVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "FormGraph", UpdateFile);
                    MyRibbonVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Ribbon", UpdateFile);
                }

                string WebUpdateFile = null;
                WebUpdateFile = MyUpdatesFolder + "WebUpdates" + VersionYear + ".ini";

                //Download the current version list
                try {
                    // Downloads the published version list with the system proxy and the current
                    // Windows credentials. Any failure is swallowed, so a copy left on disk by an
                    // earlier download is read as if it were current.
                    System.Net.WebClient client = new System.Net.WebClient();
                    client.Proxy = System.Net.WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
                    client.DownloadFile("https://www.contoso.example/updates/WebUpdates" + VersionYear + ".ini", WebUpdateFile);
                } catch (Exception) { }

                // Fingerprint of the web versions used for the skip rule. It is the five web
                // versions joined with no separator, e.g. "1.0.0.121.0.0.13...", and stays "Temp"
                // when there is no web file.
                string MyWebVersions = "Temp";
                if (File.Exists(WebUpdateFile)) {
                    MyParameterTransformerWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "ParameterXfmr", WebUpdateFile);
                    MyAddInManagerWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "AddIns", WebUpdateFile);
                    MyBridgeWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Bridge", WebUpdateFile);
                    MyFormGraphWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "FormGraph", WebUpdateFile);
                    MyRibbonWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Ribbon", WebUpdateFile);
                    MyWebVersions = MyParameterTransformerWebVersion + MyAddInManagerWebVersion + MyBridgeWebVersion + MyFormGraphWebVersion + MyRibbonWebVersion;
                } else {
                    // Without a downloaded file, these fixed values take the place of the web
                    // versions in the comparisons below; the fingerprint stays "Temp".
                    MyParameterTransformerWebVersion = "1.0.0.12";
                    MyAddInManagerWebVersion = "1.0.0.13";
                    MyBridgeWebVersion = "1.0.0.04";
                    MyFormGraphWebVersion = "1.0.0.01";
                    MyRibbonWebVersion = "1.0.0.06";
                }

                //Check if update is already being skipped
                string RFSettingsPath;
                RFSettingsPath = MyDocsDirectoryPath + @"\RFTools Files\RFSettings.ini";

                // A user who declined and chose to skip stored the fingerprint under this key, so
                // the prompt does not return until some web version changes.
                string SkippedRFToolsVersion = FileRoutines.GetValueFromUpdateIni("2020UpdateVersionToSkip", RFSettingsPath);
                if (MyWebVersions == SkippedRFToolsVersion) {
                    return Result.Succeeded;
                }

                string[] MyUpdatesAvailable = null;
                // The array starts with one slot and is resized to index + 1 before each add, so
                // it holds exactly the names added; only the count decides whether the prompt
                // appears.
                Array.Resize(ref MyUpdatesAvailable, 1);
                int MyUpdatesAvailableIndex = 0;
                MyUpdatesAvailableIndex = 0;
                // IsNewerVersion takes the web version first and the installed one second.
                // Example: if only Bridge and Ribbon are newer, the array ends as
                // {"2020Bridge.dll", "2020Ribbon.dll"} and the count is 2.
                if (FileRoutines.IsNewerVersion(MyParameterTransformerWebVersion, MyParameterTransformerVersion)) {
                    Array.Resize(ref MyUpdatesAvailable, MyUpdatesAvailableIndex + 1);
                    MyUpdatesAvailable[MyUpdatesAvailableIndex] = VersionYear + "ParameterXfmr.dll";
                    MyUpdatesAvailableIndex = MyUpdatesAvailableIndex + 1;
                }

                if (FileRoutines.IsNewerVersion(MyAddInManagerWebVersion, MyAddInManagerVersion)) {
                    Array.Resize(ref MyUpdatesAvailable, MyUpdatesAvailableIndex + 1);
                    MyUpdatesAvailable[MyUpdatesAvailableIndex] = VersionYear + "AddIns.dll";
                    MyUpdatesAvailableIndex = MyUpdatesAvailableIndex + 1;
                }

                if (FileRoutines.IsNewerVersion(MyBridgeWebVersion, MyBridgeVersion)) {
                    Array.Resize(ref MyUpdatesAvailable, MyUpdatesAvailableIndex + 1);
                    MyUpdatesAvailable[MyUpdatesAvailableIndex] = VersionYear + "Bridge.dll";
                    MyUpdatesAvailableIndex = MyUpdatesAvailableIndex + 1;
                }

                if (FileRoutines.IsNewerVersion(MyFormGraphWebVersion, MyFormGraphVersion)) {
                    Array.Resize(ref MyUpdatesAvailable, MyUpdatesAvailableIndex + 1);
                    MyUpdatesAvailable[MyUpdatesAvailableIndex] = VersionYear + "FormGraph.dll";
                    MyUpdatesAvailableIndex = MyUpdatesAvailableIndex + 1;
                }

                bool NeedUpdater = false;
                if (FileRoutines.IsNewerVersion(MyRibbonWebVersion, MyRibbonVersion)) {
                    Array.Resize(ref MyUpdatesAvailable, MyUpdatesAvailableIndex + 1);
                    MyUpdatesAvailable[MyUpdatesAvailableIndex] = VersionYear + "Ribbon.dll";
                    MyUpdatesAvailableIndex = MyUpdatesAvailableIndex + 1;
                    NeedUpdater = true;
                }

                if (MyUpdatesAvailableIndex == 0) {
                } else {
                    // Yes starts the updater through ManualUpdatesCheck.StartWebUpdater. No leads
                    // to a second prompt that offers to skip this set of versions.
                    DialogResult updateResult = System.Windows.Forms.MessageBox.Show("New features for Contoso Tools for Revit are now available.  Would you like to update now?\n\nRelease notes are available using the documentation button or on www.contoso.example", "RF Tools Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
                    if (updateResult == System.Windows.Forms.DialogResult.Yes) {
                        ManualUpdatesCheck.StartWebUpdater();
                    } else {
                        // User selected No

                        DialogResult result = System.Windows.Forms.MessageBox.Show("Would you like to skip this update?  You will not be reminded until a newer version is available.", "RF Tools Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
                        if (result == System.Windows.Forms.DialogResult.Yes) {
                            // Saves the fingerprint under the skip key, creating the settings file
                            // if needed, so the check returns early at the next shutdown.
                            WriteorCreateValueAndIni(RFSettingsPath, "2020UpdateVersionToSkip", MyWebVersions);
                            System.Windows.Forms.MessageBox.Show("Skipped.  Use the Get Updates button at any time to manually update.  You can also download the latest .exe installer from www.contoso.example to receive the latest features.", "RF Tools Update Skipped");
                        }
                    }
                }
            }
            return Result.Succeeded;
        }

        /// <summary>
        /// Builds the whole ribbon. It reads every ShowButton_* flag first, then picks the command
        /// assembly, creates the tab, the shared panel, the MEP panel and the Settings panel, and
        /// adds only the enabled buttons. Buttons in the Settings panel that have no flag are
        /// always added.
        /// </summary>
        private void CreateGARRILORRibbon(UIControlledApplication application) {
            // The help page sits in a Help folder beside this assembly and is found by swapping
            // "2020Ribbon.dll" in the assembly's own path; the Url contextual help is attached to
            // nearly every button.
            string HelpFile = this.GetType().Assembly.Location.Replace(VersionYear + "Ribbon.dll", "Help/ContosoToolsForRevit2020Help.htm");
            Autodesk.Revit.UI.ContextualHelp ContextHelpPath = new Autodesk.Revit.UI.ContextualHelp(Autodesk.Revit.UI.ContextualHelpType.Url, HelpFile);

            // Repeats the version check from OnStartup; on a mismatch the user sees a message and
            // no tab is created.
            if (application.ControlledApplication.VersionNumber != VersionYear) {
                MessageBox.Show("This version of Revit appears to be unsupported by this application.  Please contact the supplier if you feel you have received this in error.", "RFTools Version Exception");
                return;
            }

            //Check for Corporate Override
            bool UseCorporateSettings = false;
            bool RFToolsAvailable = false;
            // Both flags are fixed here: the corporate tab name is never used and contextual help
            // is always attached.
            UseCorporateSettings = false;
            RFToolsAvailable = true;

            string MyDocsDirectoryPath = null;
            MyDocsDirectoryPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            MyDocsDirectoryPath = MyDocsDirectoryPath + @"\RFTools Files\";
            try {
                // Makes sure the RFTools Files folder exists; failures are ignored because later
                // reads tolerate a missing file.
                System.IO.Directory.CreateDirectory(MyDocsDirectoryPath);
            } catch (System.Exception ex) { }

            string RFSettingsFile = null;
            RFSettingsFile = MyDocsDirectoryPath + @"RFSettings.ini";

            // When the local settings say UseNetworkSettings is true, every later read comes from
            // the file named by NetworkSettingsFilePath. ReadValueFromIni returns "" for a missing
            // file or key, so ToLower never runs on null.
            if (ReadValueFromIni("UseNetworkSettings", RFSettingsFile).ToLower() == "true") {
                RFSettingsFile = ReadValueFromIni("NetworkSettingsFilePath", RFSettingsFile);
            }

            string MyToolbarName = null;
            MyToolbarName = ReadValueFromIni("ToolBarName", RFSettingsFile);
            // An empty or missing ToolBarName falls back to "RF Tools" as the tab title.
            if (string.IsNullOrEmpty(MyToolbarName)) {
                MyToolbarName = "RF Tools";
            }

            bool ShowParameterXferToolButton;
            // Every ShowButton_* flag follows the same rule: the button is hidden only when the
            // value is "false" in any letter case. A missing key, an empty value or a missing file
            // shows it.
            if (ReadValueFromIni("ShowButton_ParameterTransformer", RFSettingsFile).ToLower() == "false") {
                ShowParameterXferToolButton = false;
            } else {
                ShowParameterXferToolButton = true;
            }

            bool ShowCreate3DViewsFromLevelsButton;
            if (ReadValueFromIni("ShowButton_3DSections", RFSettingsFile).ToLower() == "false") {
                ShowCreate3DViewsFromLevelsButton = false;
            } else {
                ShowCreate3DViewsFromLevelsButton = true;
            }

            bool ShowParameterSchedulerButton;
            if (ReadValueFromIni("ShowButton_ParameterScheduler", RFSettingsFile).ToLower() == "false") {
                ShowParameterSchedulerButton = false;
            } else {
                ShowParameterSchedulerButton = true;
            }

            bool ShowProjectSetupButton;
            if (ReadValueFromIni("ShowButton_ProjectSetup", RFSettingsFile).ToLower() == "false") {
                ShowProjectSetupButton = false;
            } else {
                ShowProjectSetupButton = true;
            }

            bool ShowParamLinkerButton;
            if (ReadValueFromIni("ShowButton_ParameterLinker", RFSettingsFile).ToLower() == "false") {
                ShowParamLinkerButton = false;
            } else {
                ShowParamLinkerButton = true;
            }

            bool ShowDraftXLButton;
            if (ReadValueFromIni("ShowButton_DraftXL", RFSettingsFile).ToLower() == "false") {
                ShowDraftXLButton = false;
            } else {
                ShowDraftXLButton = true;
            }

            bool ShowElementTagButton;
            if (ReadValueFromIni("ShowButton_ElementTag", RFSettingsFile).ToLower() == "false") {
                ShowElementTagButton = false;
            } else {
                ShowElementTagButton = true;
            }

            bool ShowQuickClashButton;
            if (ReadValueFromIni("ShowButton_QuickClash", RFSettingsFile).ToLower() == "false") {
                ShowQuickClashButton = false;
            } else {
                ShowQuickClashButton = true;
            }

            bool ShowProjectFolderButton;
            if (ReadValueFromIni("ShowButton_ProjectFolder", RFSettingsFile).ToLower() == "false") {
                ShowProjectFolderButton = false;
            } else {
                ShowProjectFolderButton = true;
            }

            bool ShowGenerateRVTNWCButton;
            if (ReadValueFromIni("ShowButton_ExportRVTNWC", RFSettingsFile).ToLower() == "false") {
                ShowGenerateRVTNWCButton = false;
            } else {
                ShowGenerateRVTNWCButton = true;
            }
            
            bool ShowRFAutomatorButton;
            if (ReadValueFromIni("ShowButton_RFAutomator", RFSettingsFile).ToLower() == "false") {
                ShowRFAutomatorButton = false;
            } else {
                ShowRFAutomatorButton = true;
            }

            bool ShowCSRunnerButton;
            if (ReadValueFromIni("ShowButton_RunCS", RFSettingsFile).ToLower() == "false") {
                ShowCSRunnerButton = false;
            } else {
                ShowCSRunnerButton = true;
            }

            bool ShowRayCastButton;
            if (ReadValueFromIni("ShowButton_RayCastTools", RFSettingsFile).ToLower() == "false") {
                ShowRayCastButton = false;
            } else {
                ShowRayCastButton = true;
            }

            bool ShowZoomSelectionButton;
            if (ReadValueFromIni("ShowButton_ZoomSelection", RFSettingsFile).ToLower() == "false") {
                ShowZoomSelectionButton = false;
            } else {
                ShowZoomSelectionButton = true;
            }

            bool ShowCADLinkButton;
            if (ReadValueFromIni("ShowButton_OpenCADLink", RFSettingsFile).ToLower() == "false") {
                ShowCADLinkButton = false;
            } else {
                ShowCADLinkButton = true;
            }

            bool ShowCircuitingButton;
            if (ReadValueFromIni("ShowButton_Circuiting", RFSettingsFile).ToLower() == "false") {
                ShowCircuitingButton = false;
            } else {
                ShowCircuitingButton = true;
            }

            bool ShowFreeMoveButton;
            if (ReadValueFromIni("ShowButton_FreeMove", RFSettingsFile).ToLower() == "false") {
                ShowFreeMoveButton = false;
            } else {
                ShowFreeMoveButton = true;
            }

            bool ShowSpaceAndZoneToolsButton;
            if (ReadValueFromIni("ShowButton_SpaceAndZoneTools", RFSettingsFile).ToLower() == "false") {
                ShowSpaceAndZoneToolsButton = false;
            } else {
                ShowSpaceAndZoneToolsButton = true;
            }

            bool ShowGetUpdatesButton;
            // Get Updates and Licensing are the only Settings-panel buttons controlled by flags;
            // Customize and Documentation have none.
            if (ReadValueFromIni("ShowButton_GetUpdates", RFSettingsFile).ToLower() == "false") {
                ShowGetUpdatesButton = false;
            } else {
                ShowGetUpdatesButton = true;
            }
            bool ShowLicensingButton;
            if (ReadValueFromIni("ShowButton_Licensing", RFSettingsFile).ToLower() == "false") {
                ShowLicensingButton = false;
            } else {
                ShowLicensingButton = true;
            }

            //BEGIN RIBBON CODE

            string MyAssemblyPath = null;
            // Command classes live in the Bridge assembly beside this one: "2020Ribbon.dll" in
            // this assembly's path is replaced with "2020Bridge.dll".
            MyAssemblyPath = this.GetType().Assembly.Location.Replace(VersionYear + "Ribbon.dll", VersionYear + "Bridge.dll");	//Normal

            string RFToolbarName = null;
            if (UseCorporateSettings) {
                RFToolbarName = "EXAMPLECORP";
            } else {
                RFToolbarName = MyToolbarName;

                string MyUserFilePath = null;
                // An updated Bridge in Documents\RFTools Files\Updates\2020UpdatedLibraries wins,
                // then one under C:\RFTools; the first that exists becomes the path every flagged
                // command button loads from.
                MyUserFilePath = MyDocsDirectoryPath + @"Updates\" + VersionYear + @"UpdatedLibraries\2020Bridge.dll";
                if (File.Exists(MyUserFilePath))
                    MyAssemblyPath = MyUserFilePath;
                else if (File.Exists(@"C:\RFTools\" + VersionYear + @"UpdatedLibraries\2020Bridge.dll")) {
                    MyUserFilePath = @"C:\RFTools\" + VersionYear + @"UpdatedLibraries\2020Bridge.dll";
                    MyAssemblyPath = MyUserFilePath;
                }
            }

            //Create ribbon tab
            application.CreateRibbonTab(RFToolbarName);

            //Create shared container
            string RFSharedPanel = "Shared Tools";
            Autodesk.Revit.UI.RibbonPanel panel2020 = null;
            // The shared panel is created only if at least one of its fourteen buttons is enabled.
            // Each button below is added under its own flag, and each of those flags is in this
            // list, so panel2020 exists whenever it is used.
            if (ShowRayCastButton | ShowZoomSelectionButton | ShowCADLinkButton | ShowProjectFolderButton | ShowDraftXLButton | ShowParamLinkerButton | ShowProjectSetupButton | ShowCreate3DViewsFromLevelsButton | ShowParameterXferToolButton | ShowElementTagButton | ShowQuickClashButton | ShowGenerateRVTNWCButton | ShowRFAutomatorButton | ShowCSRunnerButton) {
                panel2020 = application.CreateRibbonPanel(RFToolbarName, RFSharedPanel);
            }

            if (ShowParameterXferToolButton) {
                // Arguments are the internal button name, the label (\n splits it over two lines),
                // the assembly to load and the full name of the command class Revit runs on click.
                PushButtonData ParameterTransformerButtonData = new PushButtonData("ParameterTransformer", "Model Manager\n/Parameter Transformer", MyAssemblyPath, "Revit.GARRILOR.Updateparametermodifier");
                PushButton ParameterTransformerButton = panel2020.AddItem(ParameterTransformerButtonData) as PushButton;
                ParameterTransformerButton.ToolTip = "Export and import data to/from Excel. Advanced filtering of elements based on parameter or property values.  Modify parameter data of multiple families and categories simultaneously.";
                // Resource bitmaps go through LoadBitmap to become WPF images: the 16-pixel one
                // for small views, the 32-pixel one for large buttons.
                ParameterTransformerButton.Image = LoadBitmap(Properties.Resources.ParameterTransformer16);
                ParameterTransformerButton.LargeImage = LoadBitmap(Properties.Resources.ParameterTransformer32);
                //Provide a url for the help target. This help target will get launched when the UI requests information about the ContextualHelp on this PButton.

                string LongDescText = "Model Manager/Parameter Transformer Features:\n";
                LongDescText += "\n     •  Perform advanced filtering of elements by parameter or property values";
                LongDescText += "\n     •  Export element data to Excel for advanced manipulation, concatenation, and calculations";
                LongDescText += "\n     •  Import modified data from Excel into Revit elements";
                LongDescText += "\n     •  Search and export model data including parameters, locations, creator of elements, etc.";
                LongDescText += "\n     •  Modify parameters of multiple families and categories simultaneously and export to shared Excel schedule ";
                LongDescText += "\n     •  Automatically fill out parameter values with sequential numbering";
                LongDescText += "\n     •  Find and replace text in parameter values";
                LongDescText += "\n     •  Filter and select project settings like copying and pasting only selected view templates between projects";
                LongDescText += "\n     •  Edit Key Schedules using Excel";
                LongDescText += "\n     •  Create new shared parameters with associated data when importing from Excel";
                LongDescText += "\n     •  Query and export linked model data";
                LongDescText += "\n     •  Rename family types using Excel";
                LongDescText += "\n     •  Purge categories or filtered selection out of a model";
                LongDescText += "\n     •  Insert existing views onto existing sheets by specifying a sheet number in Excel";
                LongDescText += "\n     •  Control alignment and view visual styles of all viewports using Excel";
                ParameterTransformerButton.LongDescription = LongDescText;
                // RFToolsAvailable is fixed true, so contextual help is always attached.
                if ((RFToolsAvailable)) {
                    ParameterTransformerButton.SetContextualHelp(ContextHelpPath);
                }
            }
            if (ShowCreate3DViewsFromLevelsButton) {
                // A pulldown runs no command itself. Its entries are added with AddPushButton only
                // after it is on the panel, in the order they should appear in the dropdown.
                PulldownButtonData Create3DViewsPulldownData = new PulldownButtonData("3DViews", "3D Sections");
                Create3DViewsPulldownData.ToolTip = "Create custom 3D section boxes for coordination";
                Create3DViewsPulldownData.Image = LoadBitmap(Properties.Resources.SectionBox16);
                Create3DViewsPulldownData.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                if ((RFToolsAvailable)) {
                    Create3DViewsPulldownData.SetContextualHelp(ContextHelpPath);
                }
                // AddItem returns a RibbonItem; the cast to PulldownButton is what allows children
                // to be added below.
                PulldownButton Create3DViewsPulldown = panel2020.AddItem(Create3DViewsPulldownData) as PulldownButton;
                // add items to the pulldown button
                //--------------------------
                PushButton DrawBoxButton = Create3DViewsPulldown.AddPushButton(new PushButtonData("3DBox", "Draw Box", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsDrawBox"));
                DrawBoxButton.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection";
                DrawBoxButton.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                DrawBoxButton.Image = LoadBitmap(Properties.Resources.SectionBox16);
                if ((RFToolsAvailable)) {
                    DrawBoxButton.SetContextualHelp(ContextHelpPath);
                }

                PushButton DrawBoxShowCutPlaneButton = Create3DViewsPulldown.AddPushButton(new PushButtonData("3DBoxShowCutPlane", "Draw Box (Show Cut Plane)", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsDrawBoxShowCutPlane"));
                DrawBoxShowCutPlaneButton.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection based on the current view range.  Show the cut plane of the current view range.";
                DrawBoxShowCutPlaneButton.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                DrawBoxShowCutPlaneButton.Image = LoadBitmap(Properties.Resources.SectionBox16);
                if ((RFToolsAvailable)) {
                    DrawBoxShowCutPlaneButton.SetContextualHelp(ContextHelpPath);
                }

                PushButton SelectedItemsButton = Create3DViewsPulldown.AddPushButton(new PushButtonData("SelectedItems", "Selected Items", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsSelectedItems"));
                SelectedItemsButton.ToolTip = "Create a 3D Section Box around your selected items";
                SelectedItemsButton.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                SelectedItemsButton.Image = LoadBitmap(Properties.Resources.SectionBox16);
                if ((RFToolsAvailable)) {
                    SelectedItemsButton.SetContextualHelp(ContextHelpPath);
                }

                PushButton LevelOnlyButton = Create3DViewsPulldown.AddPushButton(new PushButtonData("3DLevelOnly", "Current Level", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsLevelOnly"));
                LevelOnlyButton.ToolTip = "Create a new 3D View for the current level";
                LevelOnlyButton.LargeImage = LoadBitmap(Properties.Resources.FloorPlan3D32);
                LevelOnlyButton.Image = LoadBitmap(Properties.Resources.FloorPlan3D16);
                if ((RFToolsAvailable)) {
                    LevelOnlyButton.SetContextualHelp(ContextHelpPath);
                }
                PushButton CeilingButton = Create3DViewsPulldown.AddPushButton(new PushButtonData("3DCeiling", "Current Level Ceiling", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsCeiling"));
                CeilingButton.ToolTip = "Create a new 3D View for the ceiling space of the current level (Use tool in 3D view or other non-plan view to create for all levels)";
                CeilingButton.LargeImage = LoadBitmap(Properties.Resources.CeilingSlice32);
                CeilingButton.Image = LoadBitmap(Properties.Resources.CeilingSlice16);
                if ((RFToolsAvailable)) {
                    CeilingButton.SetContextualHelp(ContextHelpPath);
                }

                PushButton AllLevelsButton = Create3DViewsPulldown.AddPushButton(new PushButtonData("3DLevels", "All Levels", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViews"));
                AllLevelsButton.ToolTip = "Create a new 3D View for each level in the project";
                AllLevelsButton.LargeImage = LoadBitmap(Properties.Resources.LevelSlice32);
                AllLevelsButton.Image = LoadBitmap(Properties.Resources.LevelSlice16);
                if ((RFToolsAvailable)) {
                    AllLevelsButton.SetContextualHelp(ContextHelpPath);
                }
            }


            if (ShowParameterSchedulerButton) {
                // Here the image, tooltip and help are set on the data before AddItem. For the
                // Parameter Transformer they were set on the returned button; both ways give the
                // same result.
                PushButtonData ParameterSchedulerButtonData = new PushButtonData("ParamScheduler", "Parameter\nScheduler", MyAssemblyPath, "Revit.GARRILOR.UpdateFamilyParamScheduler");
                ParameterSchedulerButtonData.Image = LoadBitmap(Properties.Resources.ParameterScheduler16);
                ParameterSchedulerButtonData.LargeImage = LoadBitmap(Properties.Resources.ParameterScheduler32);
                ParameterSchedulerButtonData.ToolTip = "Import, export, and transfer Shared Parameters between projects, families, and Shared Parameter Files.";
                if ((RFToolsAvailable)) {
                    ParameterSchedulerButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(ParameterSchedulerButtonData);
            }


            if (ShowProjectSetupButton) {
                PushButtonData ProjectSetupButtonData = new PushButtonData("ProjectSetup", "Project\nSetup", MyAssemblyPath, "Revit.GARRILOR.UpdateCreateViewsAndSheets");
                ProjectSetupButtonData.ToolTip = "Automate project setup including sheets and views from templates or Excel list.";
                ProjectSetupButtonData.Image = LoadBitmap(Properties.Resources.ProjectSetup16);
                ProjectSetupButtonData.LargeImage = LoadBitmap(Properties.Resources.ProjectSetup32);
                if ((RFToolsAvailable)) {
                    ProjectSetupButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(ProjectSetupButtonData);
            }


            if (ShowParamLinkerButton) {
                PushButtonData ParameterLinkerButtonData = new PushButtonData("ParameterLinker", "Parameter\nLinker", MyAssemblyPath, "Revit.GARRILOR.UpdatePLinker");
                ParameterLinkerButtonData.ToolTip = "Link parameter values and synchronize between elements including reading from those in linked models.  Link diagrams to floor plans, rooms to spaces, and more.";
                ParameterLinkerButtonData.Image = LoadBitmap(Properties.Resources.Parameter_Linker16);
                ParameterLinkerButtonData.LargeImage = LoadBitmap(Properties.Resources.Parameter_Linker32);
                if ((RFToolsAvailable)) {
                    ParameterLinkerButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(ParameterLinkerButtonData);
            }


            if (ShowDraftXLButton) {
                // Same pattern as the buttons above: set the data properties first, then add the
                // button to the shared panel.
                PushButtonData DraftXLButtonData = new PushButtonData("DraftXL", "DraftXL", MyAssemblyPath, "Revit.GARRILOR.UpdateDXL");
                DraftXLButtonData.ToolTip = "Convert Excel File to Revit Drafting View or CAD File";
                DraftXLButtonData.Image = LoadBitmap(Properties.Resources.DraftXL16);
                DraftXLButtonData.LargeImage = LoadBitmap(Properties.Resources.DraftXL32);
                if ((RFToolsAvailable)) {
                    DraftXLButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(DraftXLButtonData);
            }

            if (ShowElementTagButton) {
                PushButtonData ElementTagButtonData = new PushButtonData("ElementTag", "Element\nTagger", MyAssemblyPath, "Revit.GARRILOR.UpdateElementTag");
                ElementTagButtonData.ToolTip = "Tag all elements in multiple views and define preset tags with preset offsets.";
                ElementTagButtonData.Image = LoadBitmap(Properties.Resources.ElementTagger16);
                ElementTagButtonData.LargeImage = LoadBitmap(Properties.Resources.ElementTagger32);
                if ((RFToolsAvailable)) {
                    ElementTagButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(ElementTagButtonData);
            }


            if (ShowQuickClashButton) {
                PushButtonData QuickClashButtonData = new PushButtonData("QuickClash", "Display\nClashes", MyAssemblyPath, "Revit.GARRILOR.UpdateQuickClash");
                QuickClashButtonData.ToolTip = "Display clashes in sheets and views.  Generator a report of clashes in each sheet/view.";
                QuickClashButtonData.LargeImage = LoadBitmap(Properties.Resources.Clash32);
                QuickClashButtonData.Image = LoadBitmap(Properties.Resources.Clash16);
                if ((RFToolsAvailable)) {
                    QuickClashButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(QuickClashButtonData);
            }

            if (ShowProjectFolderButton) {
                PushButtonData ProjectFolderButtonData = new PushButtonData("OpenProjectFolder", "Project\nFolder", MyAssemblyPath, "Revit.GARRILOR.UpdateOpenProjectFolder");
                ProjectFolderButtonData.ToolTip = "Open Project Folder";
                ProjectFolderButtonData.Image = LoadBitmap(Properties.Resources.folder16);
                ProjectFolderButtonData.LargeImage = LoadBitmap(Properties.Resources.folder32);
                if ((RFToolsAvailable)) {
                    ProjectFolderButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(ProjectFolderButtonData);
            }


            if (ShowGenerateRVTNWCButton) {
                // Label, tooltip and command class differ from the neighbouring buttons; the
                // assembly path is the one chosen above.
                PushButtonData ExportRVTNWCButtonData = new PushButtonData("ExportRVTNWC", "RVT/NWC\nExport", MyAssemblyPath, "Revit.GARRILOR.UpdateModelExport");
                ExportRVTNWCButtonData.ToolTip = "Export model and/or links to a backup folder.  Works with BIM360 projects.";
                ExportRVTNWCButtonData.Image = LoadBitmap(Properties.Resources.RvtExport16);
                ExportRVTNWCButtonData.LargeImage = LoadBitmap(Properties.Resources.RvtExport32);
                if ((RFToolsAvailable)) {
                    ExportRVTNWCButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(ExportRVTNWCButtonData);
            }

            if (ShowRFAutomatorButton) {
                PushButtonData RFAutomatorButtonData = new PushButtonData("RFAutomator", "RF\nAutomator", MyAssemblyPath, "Revit.GARRILOR.UpdateRunRFAutomator");
                RFAutomatorButtonData.ToolTip = "Schedule automation tasks to run at a set time or on a recurring schedule.";  
                RFAutomatorButtonData.Image = LoadBitmap(Properties.Resources.RFAutomator16);
                RFAutomatorButtonData.LargeImage = LoadBitmap(Properties.Resources.RFAutomator32);
                if ((RFToolsAvailable)) {
                    RFAutomatorButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(RFAutomatorButtonData);
            }

            if (ShowCSRunnerButton) {
                // Like the other shared-panel buttons, this one loads its command from
                // MyAssemblyPath, so an updated Bridge replaces it too.
                PushButtonData CSRunnerButtonData = new PushButtonData("RunCS", "Run  C#\nCode", MyAssemblyPath, "Revit.GARRILOR.UpdateCSRunner");
                CSRunnerButtonData.ToolTip = "Load and run your own C# code.  Example code is provided to edit and learn from.";
                CSRunnerButtonData.Image = LoadBitmap(Properties.Resources.CSLogo16);
                CSRunnerButtonData.LargeImage = LoadBitmap(Properties.Resources.CSLogo32);
                if ((RFToolsAvailable)) {
                    CSRunnerButtonData.SetContextualHelp(ContextHelpPath);
                }
                panel2020.AddItem(CSRunnerButtonData);
            }

            // The ray-cast pulldown, the Zoom Selection button and the CAD-link pulldown share one
            // slot. AddStackedItems stacks two or three of them vertically; a single enabled item
            // goes in with AddItem.
            if (ShowRayCastButton | ShowZoomSelectionButton | ShowCADLinkButton) {
                PulldownButtonData RayCastPulldownData = new PulldownButtonData("RayCastTools", "Ray Cast Tools");
                RayCastPulldownData.ToolTip = "Cast vector rays to find closest geometry for moving or hosting.";
                RayCastPulldownData.Image = LoadBitmap(Properties.Resources.RaytraceCreator16);
                RayCastPulldownData.LargeImage = LoadBitmap(Properties.Resources.RaytraceCreator32);
                if ((RFToolsAvailable)) {
                    RayCastPulldownData.SetContextualHelp(ContextHelpPath);
                }

                // The data objects are built even when a later branch leaves some of them unused.
                PushButtonData ZoomSelectionButtonData = new PushButtonData("ZoomSelection", "Zoom Selection", MyAssemblyPath, "Revit.GARRILOR.UpdateShowSelection");
                ZoomSelectionButtonData.ToolTip = "Zoom to fit around current selected elements";
                ZoomSelectionButtonData.Image = LoadBitmap(Properties.Resources.magnify16);
                ZoomSelectionButtonData.LargeImage = LoadBitmap(Properties.Resources.magnify32);
                if ((RFToolsAvailable)) {
                    ZoomSelectionButtonData.SetContextualHelp(ContextHelpPath);
                }

                PulldownButtonData CADLinkPulldownData = new PulldownButtonData("CADLinkTools", "CAD Link Tools");
                CADLinkPulldownData.ToolTip = "Reload or Open a CAD Link for Editing.";
                CADLinkPulldownData.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                CADLinkPulldownData.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                if ((RFToolsAvailable)) {
                    CADLinkPulldownData.SetContextualHelp(ContextHelpPath);
                }

                PulldownButton RayCastPulldown = null;
                PulldownButton CADLinkPulldown = null;
                // AddStackedItems returns the items in the order given, so with all three enabled
                // [0] is the ray-cast pulldown and [2] the CAD-link pulldown; Zoom at [1] needs no
                // later access.
                if (ShowRayCastButton & ShowZoomSelectionButton & ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(RayCastPulldownData, ZoomSelectionButtonData, CADLinkPulldownData);

                    RayCastPulldown = RaytraceButtonGroup[0] as PulldownButton;
                    CADLinkPulldown = RaytraceButtonGroup[2] as PulldownButton;

                } else if ((ShowRayCastButton & ShowZoomSelectionButton != false) && !ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(RayCastPulldownData, ZoomSelectionButtonData);

                    RayCastPulldown = RaytraceButtonGroup[0] as PulldownButton;
                } else if (ShowRayCastButton & !ShowZoomSelectionButton & !ShowCADLinkButton) {
                    RayCastPulldown = panel2020.AddItem(RayCastPulldownData) as PulldownButton;
                } else if ((ShowRayCastButton & !ShowZoomSelectionButton) && ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(RayCastPulldownData, CADLinkPulldownData);
                    RayCastPulldown = RaytraceButtonGroup[0] as PulldownButton;
                    CADLinkPulldown = RaytraceButtonGroup[1] as PulldownButton;
                } else if ((!ShowRayCastButton && ShowZoomSelectionButton != false) && ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(ZoomSelectionButtonData, CADLinkPulldownData);
                    CADLinkPulldown = RaytraceButtonGroup[1] as PulldownButton;
                } else if (!ShowRayCastButton && ShowZoomSelectionButton != false && !ShowCADLinkButton) {
                    panel2020.AddItem(ZoomSelectionButtonData);
                } else if (!ShowRayCastButton & !ShowZoomSelectionButton & ShowCADLinkButton) {
                    CADLinkPulldown = panel2020.AddItem(CADLinkPulldownData) as PulldownButton;
                }


                // Every branch above with CAD enabled assigns CADLinkPulldown, and every branch
                // with ray-cast enabled assigns RayCastPulldown, which these child additions rely
                // on.
                if ((ShowCADLinkButton)) {
                    PushButtonData OpenCADLinkButtonData = new PushButtonData("OpenCADLink", "Open CAD Link", MyAssemblyPath, "Revit.GARRILOR.UpdateOpenSelectedLink");
                    OpenCADLinkButtonData.ToolTip = "Open selected linked CAD file for editing.";
                    OpenCADLinkButtonData.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                    OpenCADLinkButtonData.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                    if ((RFToolsAvailable)) {
                        OpenCADLinkButtonData.SetContextualHelp(ContextHelpPath);
                    }
                    CADLinkPulldown.AddPushButton(OpenCADLinkButtonData);
                    PushButtonData ReloadCADLinkButtonData = new PushButtonData("ReloadCADLink", "Reload CAD Link", MyAssemblyPath, "Revit.GARRILOR.UpdateReloadCADLink");
                    ReloadCADLinkButtonData.ToolTip = "Reload selected CAD link.";
                    ReloadCADLinkButtonData.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                    ReloadCADLinkButtonData.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                    if ((RFToolsAvailable)) {
                        ReloadCADLinkButtonData.SetContextualHelp(ContextHelpPath);
                    }
                    CADLinkPulldown.AddPushButton(ReloadCADLinkButtonData);
                }


                // Four ray-cast commands fill the pulldown; the button name "RayCasteMoveUp" must
                // stay as written if anything refers to it.
                if ((ShowRayCastButton)) {
                    PushButtonData RayCastMoveDownButtonData = new PushButtonData("RayCastMoveDown", "Ray Cast Move - Down", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceMoveDown");
                    RayCastMoveDownButtonData.ToolTip = "Move element down to nearest surface (e.g. Roof or Site Topography).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                    RayCastMoveDownButtonData.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveDown32red);
                    RayCastMoveDownButtonData.Image = LoadBitmap(Properties.Resources.RaytraceMoveDown16red);
                    if ((RFToolsAvailable)) {
                        RayCastMoveDownButtonData.SetContextualHelp(ContextHelpPath);
                    }
                    RayCastPulldown.AddPushButton(RayCastMoveDownButtonData);
                    PushButtonData RayCastMoveUpButtonData = new PushButtonData("RayCasteMoveUp", "Ray Cast Move - Up", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceMoveUp");
                    RayCastMoveUpButtonData.ToolTip = "Move element up to nearest surface (e.g. Ceiling or Floor).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                    RayCastMoveUpButtonData.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveUp32red);
                    RayCastMoveUpButtonData.Image = LoadBitmap(Properties.Resources.RaytraceMoveUp16red);
                    if ((RFToolsAvailable)) {
                        RayCastMoveUpButtonData.SetContextualHelp(ContextHelpPath);
                    }
                    RayCastPulldown.AddPushButton(RayCastMoveUpButtonData);
                    PushButtonData RayCastMoveToClosestWallButtonData = new PushButtonData("RayCastMoveToClosestWall", "Ray Cast Move - Closest Wall", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceMoveToClosestWall");
                    RayCastMoveToClosestWallButtonData.ToolTip = "Move element to nearest wall.";
                    RayCastMoveToClosestWallButtonData.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveLeftRight32);
                    RayCastMoveToClosestWallButtonData.Image = LoadBitmap(Properties.Resources.RaytraceMoveLeftRight16);
                    if ((RFToolsAvailable)) {
                        RayCastMoveToClosestWallButtonData.SetContextualHelp(ContextHelpPath);
                    }
                    RayCastPulldown.AddPushButton(RayCastMoveToClosestWallButtonData);
                    PushButtonData RayCastCopyWindowsButtonData = new PushButtonData("RayCastElementCopy", "Ray Cast Element Copy: Windows", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceCopyWindows");
                    RayCastCopyWindowsButtonData.ToolTip = "Energy Modeling Tool: Copy windows from linked model to walls in current model.";
                    RayCastCopyWindowsButtonData.LargeImage = LoadBitmap(Properties.Resources.CopyWindows32);
                    RayCastCopyWindowsButtonData.Image = LoadBitmap(Properties.Resources.CopyWindows16);
                    if ((RFToolsAvailable)) {
                        RayCastCopyWindowsButtonData.SetContextualHelp(ContextHelpPath);
                    }
                    RayCastPulldown.AddPushButton(RayCastCopyWindowsButtonData);
                }
            }

            string RFCircuitingPanel = "MEP Tools";
            Autodesk.Revit.UI.RibbonPanel panelcktR = null;
            // The MEP panel is created only when at least one of its three tools is enabled, and
            // the next block uses the same test.
            if (ShowCircuitingButton | ShowFreeMoveButton | ShowSpaceAndZoneToolsButton) {
                //Create a separate container
                panelcktR = application.CreateRibbonPanel(RFToolbarName, RFCircuitingPanel);
            }


            if (ShowCircuitingButton | ShowFreeMoveButton | ShowSpaceAndZoneToolsButton) {
                PulldownButtonData CircuitingPulldownData = new PulldownButtonData("Circuiting", "Circuiting");
                CircuitingPulldownData.ToolTip = "Circuiting Tools";
                CircuitingPulldownData.Image = LoadBitmap(Properties.Resources.CktMove16);
                CircuitingPulldownData.LargeImage = LoadBitmap(Properties.Resources.CktMove32);
                if ((RFToolsAvailable)) {
                    CircuitingPulldownData.SetContextualHelp(ContextHelpPath);
                }

                // Free Move and Space And Zone Tools are plain commands; only Circuiting is a
                // pulldown.
                PushButtonData FreeMoveButtonData = new PushButtonData("FreeMove", "Free Move", MyAssemblyPath, "Revit.GARRILOR.UpdateFreeMove");
                FreeMoveButtonData.ToolTip = ("Move elements freely without losing circuit information.  NOTE: Certain constraints set within the family editor may prevent some types of elements from being moved away from their host.");
                FreeMoveButtonData.Image = LoadBitmap(Properties.Resources.move16);
                FreeMoveButtonData.LargeImage = LoadBitmap(Properties.Resources.move32);
                if ((RFToolsAvailable)) {
                    FreeMoveButtonData.SetContextualHelp(ContextHelpPath);
                }

                PushButtonData SpaceAndZoneToolsButtonData = new PushButtonData("SpaceAndZoneTools", "Space And Zone Tools", MyAssemblyPath, "Revit.GARRILOR.UpdateSpaceAndZoneTools");
                SpaceAndZoneToolsButtonData.Image = LoadBitmap(Properties.Resources.RFLogo16);
                SpaceAndZoneToolsButtonData.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                SpaceAndZoneToolsButtonData.ToolTip = "Tools for creating and naming spaces and zones.";
                if ((RFToolsAvailable)) {
                    SpaceAndZoneToolsButtonData.SetContextualHelp(ContextHelpPath);
                }

                PulldownButton CircuitingPulldown = null;
                // Mirrors the ray-cast layout over the same seven combinations; every branch where
                // Circuiting is enabled captures the pulldown at index 0 or from AddItem.
                if ((ShowCircuitingButton & ShowFreeMoveButton & ShowSpaceAndZoneToolsButton)) {
                    IList<Autodesk.Revit.UI.RibbonItem> CktButtonGroup = panelcktR.AddStackedItems(CircuitingPulldownData, FreeMoveButtonData, SpaceAndZoneToolsButtonData);
                    CircuitingPulldown = CktButtonGroup[0] as PulldownButton;
                } else if (ShowCircuitingButton && ShowFreeMoveButton != false && !ShowSpaceAndZoneToolsButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> CktButtonGroup = panelcktR.AddStackedItems(CircuitingPulldownData, FreeMoveButtonData);
                    CircuitingPulldown = CktButtonGroup[0] as PulldownButton;
                } else if (ShowCircuitingButton & !ShowFreeMoveButton & !ShowSpaceAndZoneToolsButton) {
                    CircuitingPulldown = panelcktR.AddItem(CircuitingPulldownData) as PulldownButton;
                } else if ((ShowCircuitingButton & !ShowFreeMoveButton) && ShowSpaceAndZoneToolsButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> CktButtonGroup = panelcktR.AddStackedItems(CircuitingPulldownData, SpaceAndZoneToolsButtonData);
                    CircuitingPulldown = CktButtonGroup[0] as PulldownButton;
                } else if ((!ShowCircuitingButton && ShowFreeMoveButton != false) && ShowSpaceAndZoneToolsButton) {
                    // Without Circuiting no pulldown is kept, because nothing is added to these
                    // items later.
                    panelcktR.AddStackedItems(FreeMoveButtonData, SpaceAndZoneToolsButtonData);
                } else if (!ShowCircuitingButton && ShowFreeMoveButton != false && !ShowSpaceAndZoneToolsButton) {
                    panelcktR.AddItem(FreeMoveButtonData);
                } else if (!ShowCircuitingButton && !ShowFreeMoveButton && ShowSpaceAndZoneToolsButton) {
                    panelcktR.AddItem(SpaceAndZoneToolsButtonData);
                }

                // Four circuit commands are added in dropdown order; each loads from the same
                // assembly as the other buttons.
                if ((ShowCircuitingButton)) {
                    PushButton RemoveFromCktButton = CircuitingPulldown.AddPushButton(new PushButtonData("RemoveFromCkt", "Remove From Circuit", MyAssemblyPath, "Revit.GARRILOR.UpdateRemoveFromCkt"));
                    RemoveFromCktButton.ToolTip = "Remove selected elements from circuits";
                    RemoveFromCktButton.Image = LoadBitmap(Properties.Resources.Disconnect16);
                    RemoveFromCktButton.LargeImage = LoadBitmap(Properties.Resources.Disconnect32);
                    if ((RFToolsAvailable)) {
                        RemoveFromCktButton.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton MergeCktsButton = CircuitingPulldown.AddPushButton(new PushButtonData("MergeCkts", "Merge/Move Circuits", MyAssemblyPath, "Revit.GARRILOR.UpdateMergeCkts"));
                    MergeCktsButton.ToolTip = "Merge selected circuits or move all circuits to a new panel";
                    MergeCktsButton.Image = LoadBitmap(Properties.Resources.CktMove16);
                    MergeCktsButton.LargeImage = LoadBitmap(Properties.Resources.CktMove32);
                    if ((RFToolsAvailable)) {
                        MergeCktsButton.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton CktNameAndRatingButton = CircuitingPulldown.AddPushButton(new PushButtonData("CktNameAndRating", "SPARE Rating/Rename", MyAssemblyPath, "Revit.GARRILOR.UpdateCktNameAndRating"));
                    CktNameAndRatingButton.ToolTip = "Capitalize SPARE and SPACE names in schedules and set default breaker rating to 20A.";
                    CktNameAndRatingButton.Image = LoadBitmap(Properties.Resources.RFLogo16);
                    CktNameAndRatingButton.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                    if ((RFToolsAvailable)) {
                        CktNameAndRatingButton.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton HomeRunButton = CircuitingPulldown.AddPushButton(new PushButtonData("CreateHomeRuns", "Create Home Runs", MyAssemblyPath, "Revit.GARRILOR.UpdateHomeRunCreator"));
                    HomeRunButton.ToolTip = "Create a home run for each circuit in the view.";
                    HomeRunButton.Image = LoadBitmap(Properties.Resources.HomeRunCreate16);
                    HomeRunButton.LargeImage = LoadBitmap(Properties.Resources.HomeRunCreate32);
                    if ((RFToolsAvailable)) {
                        HomeRunButton.SetContextualHelp(ContextHelpPath);
                    }
                }
            }


            //Create Settings Panel
            if ((RFToolsAvailable)) {
                string RFSettingsPanel = "Settings";
                // The Settings panel is always created, because RFToolsAvailable is fixed true.
                Autodesk.Revit.UI.RibbonPanel SettingsRibbonPanel = application.CreateRibbonPanel(RFToolbarName, RFSettingsPanel);

                if ((ShowGetUpdatesButton)) {
                    // Get Updates and Documentation load their commands from this ribbon assembly
                    // rather than the Bridge, so they keep working when a Bridge override is in
                    // use.
                    PushButtonData GetUpdatesButtonData = new PushButtonData("Updates", "Get Updates", this.GetType().Assembly.Location, "Revit.GARRILOR.ManualUpdatesCheck");
                    PushButton GetUpdatesButton = SettingsRibbonPanel.AddItem(GetUpdatesButtonData) as PushButton;
                    GetUpdatesButton.ToolTip = "Check for updates.";
                    GetUpdatesButton.LargeImage = LoadBitmap(Properties.Resources.RF_Download32);
                    GetUpdatesButton.Image = LoadBitmap(Properties.Resources.RF_Download16);
                    GetUpdatesButton.SetContextualHelp(ContextHelpPath);
                }

                // Customize Toolbar is not governed by any ShowButton flag, so it is shown
                // whatever the settings file says.
                PushButtonData CustomizeButtonData = new PushButtonData("Customize", "Customize\nToolbar", MyAssemblyPath, "Revit.GARRILOR.ConfigureToolbar");
                PushButton CustomizeButton = SettingsRibbonPanel.AddItem(CustomizeButtonData) as PushButton;
                CustomizeButton.ToolTip = "Show/Hide Tools and Buttons.";
                CustomizeButton.LargeImage = LoadBitmap(Properties.Resources.Survey32);
                CustomizeButton.Image = LoadBitmap(Properties.Resources.Survey16);
                CustomizeButton.SetContextualHelp(ContextHelpPath);

                if ((ShowLicensingButton)) {
                    PushButtonData LicenseButtonData = new PushButtonData("License", "Licensing/\nActivation", MyAssemblyPath, "Revit.GARRILOR.UpdateLicenseInfo");
                    PushButton LicenseButton = SettingsRibbonPanel.AddItem(LicenseButtonData) as PushButton;
                    LicenseButton.ToolTip = "View or activate your license information."; 
                    LicenseButton.LargeImage = LoadBitmap(Properties.Resources.key32);
                    LicenseButton.Image = LoadBitmap(Properties.Resources.key16);
                    LicenseButton.SetContextualHelp(ContextHelpPath);
                }

                PushButtonData DocumentationButtonData = new PushButtonData("Documentation", "Documentation", this.GetType().Assembly.Location, "Revit.GARRILOR.DocumentationOpen");
                PushButton DocumentationButton = SettingsRibbonPanel.AddItem(DocumentationButtonData) as PushButton;
                DocumentationButton.ToolTip = "Show/Hide Tools and Buttons.";
                DocumentationButton.LargeImage = LoadBitmap(Properties.Resources.book32);
                DocumentationButton.Image = LoadBitmap(Properties.Resources.RFLogo16);
                DocumentationButton.SetContextualHelp(ContextHelpPath);

                // The test button appears only when the domain name contains a fixed marker and
                // the Windows user name matches exactly.
                if ((System.Environment.UserDomainName.ToUpper().Contains("EXAMPLECORP")))
                {
                    if (System.Environment.UserName == "devuser")
                    {
                        PushButtonData TestButtonData = new PushButtonData("TestButton", "Test\nButton", MyAssemblyPath, "Revit.GARRILOR.UpdateOtherTool2");
                        PushButton TestButton = SettingsRibbonPanel.AddItem(TestButtonData) as PushButton;
                        TestButton.ToolTip = "Caution: Only press if you know what you are doing.";
                        TestButton.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                        TestButton.Image = LoadBitmap(Properties.Resources.RFLogo16);
                        TestButton.SetContextualHelp(ContextHelpPath);
                    }
                }
            }
        }
        #region Convert Photo To BitmapSource

        [System.Runtime.InteropServices.DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        /// <summary>
        /// GetHbitmap hands the caller a new GDI handle. The finally block deletes it whether the
        /// conversion succeeds or throws, so the many button images loaded at startup leave no
        /// handles behind.
        /// </summary>
        private System.Windows.Media.Imaging.BitmapSource LoadBitmap(System.Drawing.Bitmap source) {
            IntPtr hBitmap = source.GetHbitmap();
            try {
                return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
            } finally {
                DeleteObject(hBitmap);
            }
        }
        #endregion

        /// <summary>
        /// Share-based update check. It locates the share ini, reads the add-in folder from it,
        /// keeps a local copy of UpdateUI2020.exe current from the share, and starts that updater
        /// when the share's 2020Ribbon.dll, or else its 2020Bridge.dll, is newer than the local
        /// one.
        /// </summary>
        public void CheckRibbonUpdates() {


            DateTime LocalTime;
            DateTime NetworkTime;
            LocalTime = new System.DateTime();
            NetworkTime = new System.DateTime();

            string LocalAddinNetworkPathFiles = null;
            string NetworkAddinNetworkPathFiles = null;

            string MyAppData = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
            // The local bundle folder under roaming AppData; its Contents subfolder holds the
            // updater and the DLLs compared below.
            string MyAppFilesPath = MyAppData + @"\Autodesk\Revit\Addins\2020\ContosoToolsForRevit2020.bundle\";

            string LocalUpdateEXE = null;
            LocalUpdateEXE = MyAppFilesPath + @"Contents\UpdateUI2020.exe";

            string NetworkUpdateEXE = null;
            NetworkUpdateEXE = "";

            string AddinNetworkPathIniPath = null;
            // This is an exact match on the upper-cased domain, unlike the substring test in
            // OnShutdown; it selects which of two share ini files is read.
            if (System.Environment.UserDomainName.ToUpper() == "EXAMPLECORPSH") {
                AddinNetworkPathIniPath = "\\\\files-sh.example\\Data\\STANDARDS\\Revit\\Tools\\AddIns\\_Installer\\RFToolsShanghai.ini";
            } else {
                AddinNetworkPathIniPath = "\\\\files.example\\Revit\\Tools\\AddIns\\_Installer\\RFTools.ini";
            }

            if (File.Exists(AddinNetworkPathIniPath)) {
                //Copy file to local hard drive
                try {
                    // Mirrors the share ini to a fixed local path; a failed copy is ignored.
                    System.IO.File.Copy(AddinNetworkPathIniPath, "C:\\Revit\\Common\\RFTools.ini", true);
                } catch {
                    //do nothing, continue
                }

                //Read addin version file locations
                System.IO.FileStream FileToRead = new System.IO.FileStream(AddinNetworkPathIniPath, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                System.IO.StreamReader objReader = new System.IO.StreamReader(FileToRead);
                string sLine = null;
                string PathToCheck = "";

                while ((sLine = objReader.ReadLine()) != null) {
                    int find2020AddinsNetworkPathIndex = sLine.IndexOf("[2020AddinsNetworkPath]=");
                    if (find2020AddinsNetworkPathIndex != -1) {
                        // "[2020AddinsNetworkPath]=" is 24 characters, so Substring(24) is the
                        // value only when the key starts the line. The last matching line wins.
                        // The value needs a trailing separator because file names are appended
                        // directly, e.g. "X:\Share\" + "UpdateUI2020.exe".
                        PathToCheck = sLine.Substring(24);
                        NetworkUpdateEXE = PathToCheck + "UpdateUI2020.exe";
                    }
                }
                objReader.Close();

                //Local and Network Paths Exist
                //Check whether the update program on the network share has been updated
                if (File.Exists(LocalUpdateEXE) && File.Exists(NetworkUpdateEXE)) {
                    LocalTime = File.GetLastWriteTime(LocalUpdateEXE);
                    NetworkTime = File.GetLastWriteTime(NetworkUpdateEXE);

                    switch (DateTime.Compare(LocalTime, NetworkTime)) {
                        case -1:
                            //"The first time value is earlier than the second value."
                            System.IO.File.Copy(NetworkUpdateEXE, LocalUpdateEXE, true);
                            break;
                        case 1:
                            //"The first time is later than the second value."
                            break;
                        case 0:
                            //"The two times are equal."
                            break;
                    }
                } else {
                    //Create local file if it doesn't exist
                    if (File.Exists(NetworkUpdateEXE)) {
                        // With no local updater, any copy on the share is installed; if the
                        // share's is missing too, nothing is copied.
                        System.IO.File.Copy(NetworkUpdateEXE, LocalUpdateEXE, true);
                    }
                }

                //Do EXE If The Update On The Network Share Is Newer
                if (File.Exists(LocalUpdateEXE)) {
                    bool UpdaterStarted = false;
                    // For a missing file GetLastWriteTime returns a fixed earliest time rather
                    // than throwing, so a missing local DLL always counts as older than one on the
                    // share.
                    LocalAddinNetworkPathFiles = MyAppFilesPath + @"Contents\2020Ribbon.dll";
                    NetworkAddinNetworkPathFiles = PathToCheck + "2020Ribbon.dll";
                    LocalTime = File.GetLastWriteTime(LocalAddinNetworkPathFiles);

                    if (File.Exists(NetworkAddinNetworkPathFiles)) {
                        NetworkTime = File.GetLastWriteTime(NetworkAddinNetworkPathFiles);

                        // -1 means the local DLL is older; the updater is then started without
                        // waiting, and the flag stops the Bridge check so it runs only once.
                        switch (DateTime.Compare(LocalTime, NetworkTime)) {
                            case -1:
                                //"The first time value is earlier than the second value."
                                System.Diagnostics.Process AutoUpdateUIEXEProcess2 = new System.Diagnostics.Process();
                                AutoUpdateUIEXEProcess2.StartInfo.FileName = LocalUpdateEXE ;
                                AutoUpdateUIEXEProcess2.Start();
                                UpdaterStarted = true;
                                break;
                            case 1:
                                //"The first time is later than the second value."
                                break;
                            case 0:
                                //"The two times are equal."
                                break;
                        }
                    }

                    // The Bridge is compared only when the Ribbon DLL did not trigger the updater.
                    if (!UpdaterStarted) {
                        //Check next file
                        LocalAddinNetworkPathFiles = MyAppFilesPath + @"Contents\2020Bridge.dll";
                        NetworkAddinNetworkPathFiles = PathToCheck + "2020Bridge.dll";
                        LocalTime = File.GetLastWriteTime(LocalAddinNetworkPathFiles);

                        if (File.Exists(NetworkAddinNetworkPathFiles)) {
                            NetworkTime = File.GetLastWriteTime(NetworkAddinNetworkPathFiles);

                            switch (DateTime.Compare(LocalTime, NetworkTime)) {
                                case -1:
                                    //"The first time value is earlier than the second value."
                                    System.Diagnostics.Process AutoUpdateUIEXEProcess3 = new System.Diagnostics.Process();
                                    AutoUpdateUIEXEProcess3.StartInfo.FileName = LocalUpdateEXE ;
                                    AutoUpdateUIEXEProcess3.Start();
                                    break;
                                case 1:
                                    //"The first time is later than the second value."
                                    break;
                                case 0:
                                    //"The two times are equal."
                                    break;
                            }
                        }
                    }
                }
            } else {
                //No network updates available
                string MyRFFilePaths = null;
                // When the share ini cannot be reached, the bundled RFTools resource text is
                // written to the share ini path, but only on machines that have this local
                // FilePaths.ini; errors are ignored.
                MyRFFilePaths = "C:\\Revit\\Common\\FilePaths.ini";
                if (File.Exists(MyRFFilePaths)) {
                    try {
                        System.IO.File.WriteAllText(AddinNetworkPathIniPath, Properties.Resources.RFTools);	//To Shanghai Network Location
                    } catch {
                        //do nothing, continue
                    }
                }
            }
        }

        /// <summary>
        /// Returns the file-name part of an existing file, or an empty string. A path ending in a
        /// backslash gives "". A bare name is looked up in the current directory and returned
        /// unchanged if found. Otherwise the part after the last backslash is returned when the
        /// file exists, e.g. "C:\a\b.txt" gives "b.txt".
        /// </summary>
        public static string ExtractFilename(string filepath) {
            if (filepath.Trim().EndsWith("\\"))
                return string.Empty;

            int pos = filepath.LastIndexOf('\\');
            if (pos == -1) {
                string fullpath = System.Environment.CurrentDirectory + Path.DirectorySeparatorChar + filepath;
                if (File.Exists(fullpath))
                    return filepath;
                else
                    return string.Empty;

            } else {
                if (File.Exists(filepath))
                    return filepath.Substring(pos + 1);
                else
                    return string.Empty;
            }
        }

        /// <summary>
        /// Returns the value of the first line that contains "[Name]=", or "" when the file or key
        /// is missing. The match is case-sensitive. The value starts at 1-based position Len(name)
        /// + 4, which lands after the key only when the key begins the line. Example:
        /// "[ToolBarName]=My Tools" has an 11-character name, so the value starts at position 15
        /// and reads "My Tools".
        /// </summary>
        public static string ReadValueFromIni(string ParameterName, string INIPathToRead) {
            string ParameterNameToReturn;
            ParameterNameToReturn = "";

            // VB Dir serves as the existence test; an empty result skips the read and leaves the
            // default "".
            if (!String.IsNullOrEmpty(Microsoft.VisualBasic.FileSystem.Dir(INIPathToRead, Microsoft.VisualBasic.FileAttribute.Normal))) {
                Array LinesArray = null;
                List<string> Lines = new List<string>();
                LinesArray = File.ReadAllLines(INIPathToRead);
                var LinesArrayStr = (IEnumerable<string>)LinesArray;
                Lines.AddRange(LinesArrayStr);
                Array.Clear(LinesArray, 0, LinesArray.Length);

                int LineCounter = 0;
                for (LineCounter = 0; LineCounter <= Lines.Count - 1; LineCounter++) {
                    if (Microsoft.VisualBasic.Strings.InStr(Lines[LineCounter], "[" + ParameterName + "]=", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
                        ParameterNameToReturn = Microsoft.VisualBasic.Strings.Mid(Lines[LineCounter], Microsoft.VisualBasic.Strings.Len(ParameterName) + 4);
                        break;
                    }
                }
            }

            return ParameterNameToReturn;
        }

        /// <summary>
        /// Sets "[Name]=value" in a bracketed-key ini. It replaces the first line containing the
        /// key or appends a new line, creating the file when absent, and always writes the whole
        /// file back in UTF-16. It returns true whenever it does not throw; I/O errors, such as a
        /// missing folder, propagate.
        /// </summary>
        public static bool WriteorCreateValueAndIni(string IniFilePath, string ParameterName, string ValueToWrite) {
            Array LinesArray = null;
            List<string> Lines = new List<string>();

            if (System.IO.File.Exists(IniFilePath)) {
                LinesArray = File.ReadAllLines(IniFilePath);
                var LinesArrayStr = (IEnumerable<string>)LinesArray;
                Lines.AddRange(LinesArrayStr);
                Array.Clear(LinesArray, 0, LinesArray.Length);

                int LineCounter = 0;
                int LineToModify;
                LineToModify = -1;

                for (LineCounter = 0; LineCounter <= Lines.Count - 1; LineCounter++) {
                    // This match ignores case, unlike ReadValueFromIni, so a stored key that
                    // differs only in case is replaced here but is not found by that reader.
                    if (Microsoft.VisualBasic.Strings.InStr(Lines[LineCounter], "[" + ParameterName + "]=", Microsoft.VisualBasic.CompareMethod.Text) > 0) {
                        LineToModify = LineCounter;
                        break; 
                    }
                }
                if (LineToModify == -1) {
                    //NEW PARAMETER, ADD IT
                    Lines.Insert(Lines.Count, "[" + ParameterName + "]=" + ValueToWrite);
                } else {
                    //EXISTING PARAMETER, UPDATE IT
                    Lines[LineToModify] = "[" + ParameterName + "]=" + ValueToWrite;
                }

                LinesArray = Lines.ToArray();
                IEnumerable<string> LinesArrayStrEnum = null;
                LinesArrayStrEnum = (IEnumerable<string>)LinesArray;
                // Encoding.Unicode writes UTF-16 with a byte-order mark, so the readers must
                // detect it, as File.ReadAllLines does.
                System.IO.File.WriteAllLines(IniFilePath, LinesArrayStrEnum, Encoding.Unicode);

                return true;
            } else {
                Lines.Add("[" + ParameterName + "]=" + ValueToWrite);
                LinesArray = Lines.ToArray();
                IEnumerable<string> LinesArrayStrEnum2 = null;
                LinesArrayStrEnum2 = (IEnumerable<string>)LinesArray;
                System.IO.File.WriteAllLines(IniFilePath, LinesArrayStrEnum2, Encoding.Unicode);

                return true;
            }
        }

        /// <summary>
        /// Roaming AppData of the current user, where OnStartup looks for the per-user add-in
        /// manifest.
        /// </summary>
        static string UserAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        /// <summary>
        /// Despite its name, this is the machine-wide CommonApplicationData folder, where OnStartup
        /// looks for the installer bundle.
        /// </summary>
        static string AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        /// <summary>
        /// The user's Documents folder; OnStartup and OnOpen build RFTools Files paths from it.
        /// </summary>
        static string MyDocsPath = Environment.GetFolderPath((Environment.SpecialFolder.Personal));

    }
}
