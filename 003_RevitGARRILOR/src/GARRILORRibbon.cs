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
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]

    public class GARRILORRibbon : IExternalApplication
    {
        public const string VersionYear = "2020";
        public ExternalEvent ShouldOpenDraftXL = null;
        public ExternalEvent ShouldStartRFAutomation = null;
        #region Get Window Name via Win API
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
            IntPtr hWnd = IntPtr.Zero;
            System.Text.StringBuilder text = new System.Text.StringBuilder(256);

            hWnd = GetForegroundWindow();

            if (GetWindowText(hWnd, text, 256) > 0)
            {
                return text.ToString();
            }

            return null;
        }
        #endregion

        public Autodesk.Revit.UI.Result OnStartup(UIControlledApplication application) {
            try {
                string MyInstaller;
                var ControlledApplication = application.ControlledApplication;
   
                MyInstaller = AppDataPath + @"\Autodesk\ApplicationPlugins\ContosoToolsInstallManager" + VersionYear + ".bundle\\ContosoToolsInstallManager" + VersionYear + ".addin";
                string RFSettingsFile = MyDocsPath + @"\RFTools Files\RFSettings.ini";
                if (File.Exists(MyInstaller) == false && FileRoutines.GetValueFromUpdateIni("CreatedByInstallManager" + VersionYear, RFSettingsFile) == "True") {
                    try {
                        System.IO.File.Delete(RFSettingsFile);
                        string MyUserAddin = UserAppDataPath + @"\Autodesk\Revit\Addins\" + VersionYear + @"\ContosoToolsForRevit" + VersionYear + ".addin";
                        if (File.Exists(MyUserAddin)) {
                            File.Delete(MyUserAddin);
                        }
                    } catch (Exception) { }
                } else {

                    if (ControlledApplication.VersionNumber.ToString() != VersionYear) {
                        return Autodesk.Revit.UI.Result.Failed;
                    }

                    CreateGARRILORRibbon(application);   // Call the common ribbon code

                }
                if (ControlledApplication != null) {
                    ControlledApplication.DocumentOpened += OnOpen;
                    ControlledApplication.ApplicationInitialized += OnApplicationInitialized;
                }
                return Result.Succeeded;
            } catch (Exception EX1) {
                System.Windows.Forms.MessageBox.Show(EX1.ToString(), "Ribbon");
                return Result.Failed;
            }
        }

        public void OnApplicationInitialized(object obj, Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs args) {
            Autodesk.Revit.ApplicationServices.Application app = obj as Autodesk.Revit.ApplicationServices.Application;
            UIApplication uiApp = new UIApplication(app);

            // Check for startup task
            string MyDocsDirectoryPath = null;
            MyDocsDirectoryPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
            string AutomationTaskFile = MyDocsDirectoryPath + @"\RFTools Files\RFAutomation\RFAutomationTaskList.txt";
            if (System.IO.File.Exists(AutomationTaskFile)) {
                bool AutomationTaskFoundThisYear = false;
                string[] Lines = System.IO.File.ReadAllLines(AutomationTaskFile);
                foreach (string Line in Lines) {
                    string[] LineParameters = Line.Split('\t');
                    string MyAutoYear = "";

                    try {
                        if (LineParameters.Length > 2) {
                            MyAutoYear = LineParameters[2];
                        }
                        if (MyAutoYear == app.VersionNumber.ToString()) {
                            AutomationTaskFoundThisYear = true;
                            break;
                        }
                    } catch (Exception EX1) { }
                }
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
                    frm.Show();
                    //---------------------------
                }
            }

        }

        public void OnOpen(object obj, Autodesk.Revit.DB.Events.DocumentOpenedEventArgs args) {

            Autodesk.Revit.ApplicationServices.Application app = obj as Autodesk.Revit.ApplicationServices.Application;

            UIApplication uiApp = new UIApplication(app);
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Document ActiveDocument = args.Document;

            try {

                bool IsServerBased = true;
                if (IsServerBased) {
                    try {
                        ModelPath MyCentralModelPath = null;
                        ModelPath MyC2CFilePath = null;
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
                        string MyUserID = ActiveDocument.Application.LoginUserId.ToString();
                        string CacheFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                        CacheFolderPath = CacheFolderPath + @"\Autodesk\Revit\Autodesk Revit " + ActiveDocument.Application.VersionNumber + @"\CollaborationCache\" + MyUserID + @"\";
                        bool ServerBasedC2CFound = false;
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
                        if (ActiveDocument.IsWorkshared) {
                            if (ActiveDocument.GetWorksharingCentralModelPath() != null)
                                ModelPathString = ModelPathUtils.ConvertModelPathToUserVisiblePath(ActiveDocument.GetWorksharingCentralModelPath());
                        } if (ModelPathString == null)
                            ModelPathString = ActiveDocument.PathName;

                        string ModelNameToLoad = "";
                        if (ModelPathString != null)
                            ModelNameToLoad = Path.GetFileName(ModelPathString);

                        //Start File (Model) Tracking
                        //------------------------

                        //Create folder for RFTools files
                        string MyDocsFolder = null;
                        MyDocsFolder = MyDocsPath + @"\RFTools Files\RFAutomation\";
                        System.IO.Directory.CreateDirectory(MyDocsFolder);

                        string FileName = MyDocsFolder + "ModelOpenHistory.txt";

                        string NowString = System.DateTime.Now.ToString();
                        string ComputerName = System.Environment.UserName;
                        string RevitYear = app.VersionNumber;
                        string RevitBuild = app.VersionBuild;
                        string MachineName = System.Environment.MachineName;
                        string RevitUserName = app.Username;

                        if (ModelNameToLoad != "") {
                            File.AppendAllText(FileName, NowString + "\t" + ModelNameToLoad + "\t" + ModelPathString + "\t" + RevitYear + "\t" + ProjectGUID + "\t" + ModelGUID + "\t" + Region + "\t" + RevitBuild + "\t" + MachineName + "\t" + RevitUserName + "\t" + ComputerName + System.Environment.NewLine, Encoding.Unicode);
                        }

                        //End File (Model) Tracking
                        //-------------------------

                    } catch (Exception EX1) {
                        string ErrMsg = "";
                    }
                }
            } catch (Exception EX2) {
                string ErrMsg = "";
            }

            bool ShouldOpenDraftXLAfterOpen = false;
            ShouldOpenDraftXLAfterOpen = CheckIfUpdatedExcelFilesExist(ActiveDocument);
            if (ShouldOpenDraftXLAfterOpen) {
                OpenDraftXLHandler OpenDraftXLAfterOpen = new OpenDraftXLHandler();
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

        public bool CheckIfUpdatedExcelFilesExist(Document MyDoc) {

            string MyFilePath = GetDraftXLFilePath(MyDoc);
            if (MyFilePath == null) {
                return false;
            } else if (MyFilePath == "") {
                return false;
            } else {
                if (File.Exists(MyFilePath)) {
                    string[] Lines = File.ReadAllLines(MyFilePath);
                    foreach (string Line in Lines) {
                        string[] LineParameters = Line.Split('\t');
                        string MyExcelPath = LineParameters[0];
                        string MyFileInfo = "";
                        try { MyFileInfo = LineParameters[4]; } catch (Exception EX1) { }
                        string MyRequest = "";
                        string GoodExcelPath = MyExcelPath;
                        if (MyExcelPath.StartsWith("%UserProfile%")) {
                            string UserProfilePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile);
                            GoodExcelPath = MyExcelPath.Replace("%UserProfile%", UserProfilePath);
                        }
                        if (!File.Exists(GoodExcelPath)) return true;

                        try {
                            FileInfo MyFileInfoToCompare = new FileInfo(GoodExcelPath);
                            DateTime MyDateTimeDisk = MyFileInfoToCompare.LastWriteTime;
                            string[] FileInfoInfo = MyFileInfo.Split('_');
                            string MyFileYear = FileInfoInfo[0];
                            string MyFileMonth = FileInfoInfo[1];
                            string MyFileDay = FileInfoInfo[2];
                            string MyFileHour = FileInfoInfo[3];
                            string MyFileMinute = FileInfoInfo[4];
                            string MyFileSecond = FileInfoInfo[5];
                            DateTime MyDateTimeFromFile = new DateTime(System.Convert.ToInt32(MyFileYear), System.Convert.ToInt32(MyFileMonth), System.Convert.ToInt32(MyFileDay), System.Convert.ToInt32(MyFileHour), System.Convert.ToInt32(MyFileMinute), System.Convert.ToInt32(MyFileSecond));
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
                return false;
            }
        }

        private string GetDraftXLFilePath(Document MyDoc) {
            string MyPath;
            string MyCentralModelPathString = null;

            string ModelPath;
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
            if (ModelPathString.Length > 4) {
                ModelPathString = ModelPathString.Substring(0, ModelPathString.Length - 4);
            }
            string ModelBackupFolder = "";
            ModelBackupFolder = Path.GetDirectoryName(RevitPath);
            if (Microsoft.VisualBasic.Strings.Right(ModelBackupFolder, 1) != "\\") ModelBackupFolder += "\\";
            string SchemaModelFolder = "";
            try {
                SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD"));
                schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
                schemaBuilder.SetWriteAccessLevel(AccessLevel.Vendor);
                schemaBuilder.SetVendorId("RUSH");
                FieldBuilder fieldBuilder_value = schemaBuilder.AddSimpleField("RFSharedFilesPath", typeof(string));
                schemaBuilder.SetSchemaName("RFProjects");
                Schema MySchema = Schema.Lookup(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD")) ?? schemaBuilder.Finish();
                // read element from Revit document and CHECK Get if entity is exists for schema or not. 
                // if entity is exist the get value of string field 
                var MyEntity = new Entity(MySchema);
                // simple feild  of the schema 
                Autodesk.Revit.DB.ExtensibleStorage.Field myField = MySchema.GetField("RFSharedFilesPath");
                Entity entity = MyDoc.ProjectInformation.GetEntity(MySchema);
                if (entity != null) {
                    if (entity.Schema != null) {
                        try {
                            SchemaModelFolder = entity.Get<string>(myField);
                            if (SchemaModelFolder.StartsWith("%UserProfile%")) {
                                string UserProfilePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile);
                                SchemaModelFolder = SchemaModelFolder.Replace("%UserProfile%", UserProfilePath);
                            }
                            ModelBackupFolder = SchemaModelFolder;
                            if (Microsoft.VisualBasic.Strings.Right(ModelBackupFolder, 1) != "\\") ModelBackupFolder += "\\";
                        } catch (Exception EX1) {
                        }
                    }
                }
            } catch (Exception EX1) {
            }
            if (SchemaModelFolder == null) SchemaModelFolder = "";

            if (SchemaModelFolder == "") {
                //Currently will fail if shared files path not set
                if (!Directory.Exists(ModelBackupFolder)) {
                    return "";
                }
            }
            if (!Directory.Exists(ModelBackupFolder)) {
                return "";
            }
            MyPath = ModelBackupFolder + @"DraftXLProjectFiles_" + ModelPathString + @".txt";
            return MyPath;
        }

        public Autodesk.Revit.UI.Result OnShutdown(UIControlledApplication application) {
            int UpdateCheckResult = 1;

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
                UpdateFile = MyUpdatesFolder + "Updates" + VersionYear +  ".ini";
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
                    System.Net.WebClient client = new System.Net.WebClient();
                    client.Proxy = System.Net.WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
                    client.DownloadFile("https://www.contoso.example/updates/WebUpdates" + VersionYear + ".ini", WebUpdateFile);
                } catch (Exception) { }

                string MyWebVersions = "Temp";
                if (File.Exists(WebUpdateFile)) {
                    MyParameterTransformerWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "ParameterXfmr", WebUpdateFile);
                    MyAddInManagerWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "AddIns", WebUpdateFile);
                    MyBridgeWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Bridge", WebUpdateFile);
                    MyFormGraphWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "FormGraph", WebUpdateFile);
                    MyRibbonWebVersion = FileRoutines.GetValueFromUpdateIni(VersionYear + "Ribbon", WebUpdateFile);
                    MyWebVersions = MyParameterTransformerWebVersion + MyAddInManagerWebVersion + MyBridgeWebVersion + MyFormGraphWebVersion + MyRibbonWebVersion;
                } else {
                    MyParameterTransformerWebVersion = "1.0.0.12";
                    MyAddInManagerWebVersion = "1.0.0.13";
                    MyBridgeWebVersion = "1.0.0.04";
                    MyFormGraphWebVersion = "1.0.0.01";
                    MyRibbonWebVersion = "1.0.0.06";
                }

                //Check if update is already being skipped
                string RFSettingsPath;
                RFSettingsPath = MyDocsDirectoryPath + @"\RFTools Files\RFSettings.ini";

                string SkippedRFToolsVersion = FileRoutines.GetValueFromUpdateIni("2020UpdateVersionToSkip", RFSettingsPath);
                if (MyWebVersions == SkippedRFToolsVersion) {
                    return Result.Succeeded;
                }

                string[] MyUpdatesAvailable = null;
                Array.Resize(ref MyUpdatesAvailable, 1);
                int MyUpdatesAvailableIndex = 0;
                MyUpdatesAvailableIndex = 0;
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
                    DialogResult printDlgResult = System.Windows.Forms.MessageBox.Show("New features for Contoso Tools for Revit are now available.  Would you like to update now?\n\nRelease notes are available using the documentation button or on www.contoso.example", "RF Tools Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
                    if (printDlgResult == System.Windows.Forms.DialogResult.Yes) {
                        ManualUpdatesCheck.StartWebUpdater();
                    } else {
                        // User selected No

                        DialogResult result = System.Windows.Forms.MessageBox.Show("Would you like to skip this update?  You will not be reminded until a newer version is available.", "RF Tools Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
                        if (result == System.Windows.Forms.DialogResult.Yes) {
                            WriteorCreateValueAndIni(RFSettingsPath, "2020UpdateVersionToSkip", MyWebVersions);
                            System.Windows.Forms.MessageBox.Show("Skipped.  Use the Get Updates button at any time to manually update.  You can also download the latest .exe installer from www.contoso.example to receive the latest features.", "RF Tools Update Skipped");
                        }
                    }
                }
            }
            return Result.Succeeded;
        }

        private void CreateGARRILORRibbon(UIControlledApplication application) {
            string HelpFile = this.GetType().Assembly.Location.Replace(VersionYear + "Ribbon.dll", "Help/ContosoToolsForRevit2020Help.htm");
            Autodesk.Revit.UI.ContextualHelp ContextHelpPath = new Autodesk.Revit.UI.ContextualHelp(Autodesk.Revit.UI.ContextualHelpType.Url, HelpFile);

            if (application.ControlledApplication.VersionNumber != VersionYear) {
                MessageBox.Show("This version of Revit appears to be unsupported by this application.  Please contact the supplier if you feel you have received this in error.", "RFTools Version Exception");
                return;
            }

            //Check for Corporate Override
            bool UseCorporateSettings = false;
            bool RFToolsAvailable = false;
            UseCorporateSettings = false;
            RFToolsAvailable = true;

            string MyDocsDirectoryPath = null;
            MyDocsDirectoryPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            MyDocsDirectoryPath = MyDocsDirectoryPath + @"\RFTools Files\";
            try {
                System.IO.Directory.CreateDirectory(MyDocsDirectoryPath);
            } catch (System.Exception ex) { }

            string RFSettingsFile = null;
            RFSettingsFile = MyDocsDirectoryPath + @"RFSettings.ini";

            if (ReadValueFromIni("UseNetworkSettings", RFSettingsFile).ToLower() == "true") {
                RFSettingsFile = ReadValueFromIni("NetworkSettingsFilePath", RFSettingsFile);
            }

            string MyToolbarName = null;
            MyToolbarName = ReadValueFromIni("ToolBarName", RFSettingsFile);
            if (string.IsNullOrEmpty(MyToolbarName)) {
                MyToolbarName = "RF Tools";
            }

            bool ShowParameterXferToolButton;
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
            MyAssemblyPath = this.GetType().Assembly.Location.Replace(VersionYear + "Ribbon.dll", VersionYear + "Bridge.dll");	//Normal

            string RFToolbarName = null;
            if (UseCorporateSettings) {
                RFToolbarName = "EXAMPLECORP";
            } else {
                RFToolbarName = MyToolbarName;

                string MyUserFilePath = null;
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
            if (ShowRayCastButton | ShowZoomSelectionButton | ShowCADLinkButton | ShowProjectFolderButton | ShowDraftXLButton | ShowParamLinkerButton | ShowProjectSetupButton | ShowCreate3DViewsFromLevelsButton | ShowParameterXferToolButton | ShowElementTagButton | ShowQuickClashButton | ShowGenerateRVTNWCButton | ShowRFAutomatorButton | ShowCSRunnerButton) {
                panel2020 = application.CreateRibbonPanel(RFToolbarName, RFSharedPanel);
            }

            if (ShowParameterXferToolButton) {
                PushButtonData KFF = new PushButtonData("ParameterTransformer", "Model Manager\n/Parameter Transformer", MyAssemblyPath, "Revit.GARRILOR.Updateparametermodifier");
                PushButton KWF = panel2020.AddItem(KFF) as PushButton;
                KWF.ToolTip = "Export and import data to/from Excel. Advanced filtering of elements based on parameter or property values.  Modify parameter data of multiple families and categories simultaneously.";
                KWF.Image = LoadBitmap(Properties.Resources.ParameterTransformer16);
                KWF.LargeImage = LoadBitmap(Properties.Resources.ParameterTransformer32);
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
                KWF.LongDescription = LongDescText;
                if ((RFToolsAvailable)) {
                    KWF.SetContextualHelp(ContextHelpPath);
                }
            }
            if (ShowCreate3DViewsFromLevelsButton) {
                PulldownButtonData RFF = new PulldownButtonData("3DViews", "3D Sections");
                RFF.ToolTip = "Create custom 3D section boxes for coordination";
                RFF.Image = LoadBitmap(Properties.Resources.SectionBox16);
                RFF.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                if ((RFToolsAvailable)) {
                    RFF.SetContextualHelp(ContextHelpPath);
                }
                PulldownButton RWF = panel2020.AddItem(RFF) as PulldownButton;
                // add items to the pulldown button
                //--------------------------
                PushButton RWBox = RWF.AddPushButton(new PushButtonData("3DBox", "Draw Box", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsDrawBox"));
                RWBox.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection";
                RWBox.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                RWBox.Image = LoadBitmap(Properties.Resources.SectionBox16);
                if ((RFToolsAvailable)) {
                    RWBox.SetContextualHelp(ContextHelpPath);
                }

                PushButton RWBoxShowCutPlane = RWF.AddPushButton(new PushButtonData("3DBoxShowCutPlane", "Draw Box (Show Cut Plane)", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsDrawBoxShowCutPlane"));
                RWBoxShowCutPlane.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection based on the current view range.  Show the cut plane of the current view range.";
                RWBoxShowCutPlane.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                RWBoxShowCutPlane.Image = LoadBitmap(Properties.Resources.SectionBox16);
                if ((RFToolsAvailable)) {
                    RWBoxShowCutPlane.SetContextualHelp(ContextHelpPath);
                }

                PushButton RWT = RWF.AddPushButton(new PushButtonData("SelectedItems", "Selected Items", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsSelectedItems"));
                RWT.ToolTip = "Create a 3D Section Box around your selected items";
                RWT.LargeImage = LoadBitmap(Properties.Resources.SectionBox32);
                RWT.Image = LoadBitmap(Properties.Resources.SectionBox16);
                if ((RFToolsAvailable)) {
                    RWT.SetContextualHelp(ContextHelpPath);
                }

                PushButton RWL = RWF.AddPushButton(new PushButtonData("3DLevelOnly", "Current Level", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsLevelOnly"));
                RWL.ToolTip = "Create a new 3D View for the current level";
                RWL.LargeImage = LoadBitmap(Properties.Resources.FloorPlan3D32);
                RWL.Image = LoadBitmap(Properties.Resources.FloorPlan3D16);
                if ((RFToolsAvailable)) {
                    RWL.SetContextualHelp(ContextHelpPath);
                }
                PushButton RWC = RWF.AddPushButton(new PushButtonData("3DCeiling", "Current Level Ceiling", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViewsCeiling"));
                RWC.ToolTip = "Create a new 3D View for the ceiling space of the current level (Use tool in 3D view or other non-plan view to create for all levels)";
                RWC.LargeImage = LoadBitmap(Properties.Resources.CeilingSlice32);
                RWC.Image = LoadBitmap(Properties.Resources.CeilingSlice16);
                if ((RFToolsAvailable)) {
                    RWC.SetContextualHelp(ContextHelpPath);
                }

                PushButton RWF2 = RWF.AddPushButton(new PushButtonData("3DLevels", "All Levels", MyAssemblyPath, "Revit.GARRILOR.UpdateCreate3DViews"));
                RWF2.ToolTip = "Create a new 3D View for each level in the project";
                RWF2.LargeImage = LoadBitmap(Properties.Resources.LevelSlice32);
                RWF2.Image = LoadBitmap(Properties.Resources.LevelSlice16);
                if ((RFToolsAvailable)) {
                    RWF2.SetContextualHelp(ContextHelpPath);
                }
            }


            if (ShowParameterSchedulerButton) {
                PushButtonData ECV = new PushButtonData("ParamScheduler", "Parameter\nScheduler", MyAssemblyPath, "Revit.GARRILOR.UpdateFamilyParamScheduler");
                ECV.Image = LoadBitmap(Properties.Resources.ParameterScheduler16);
                ECV.LargeImage = LoadBitmap(Properties.Resources.ParameterScheduler32);
                ECV.ToolTip = "Import, export, and transfer Shared Parameters between projects, families, and Shared Parameter Files.";
                if ((RFToolsAvailable)) {
                    ECV.SetContextualHelp(ContextHelpPath);
                }
                PushButton ORF = panel2020.AddItem(ECV) as PushButton;
            }


            if (ShowProjectSetupButton) {
                PushButtonData Mcvbv = new PushButtonData("ProjectSetup", "Project\nSetup", MyAssemblyPath, "Revit.GARRILOR.UpdateCreateViewsAndSheets");
                Mcvbv.ToolTip = "Automate project setup including sheets and views from templates or Excel list.";
                Mcvbv.Image = LoadBitmap(Properties.Resources.ProjectSetup16);
                Mcvbv.LargeImage = LoadBitmap(Properties.Resources.ProjectSetup32);
                if ((RFToolsAvailable)) {
                    Mcvbv.SetContextualHelp(ContextHelpPath);
                }
                PushButton Mtrhdr = panel2020.AddItem(Mcvbv) as PushButton;
            }


            if (ShowParamLinkerButton) {
                PushButtonData NCvdbv = new PushButtonData("ParameterLinker", "Parameter\nLinker", MyAssemblyPath, "Revit.GARRILOR.UpdatePLinker");
                NCvdbv.ToolTip = "Link parameter values and synchronize between elements including reading from those in linked models.  Link diagrams to floor plans, rooms to spaces, and more.";
                NCvdbv.Image = LoadBitmap(Properties.Resources.Parameter_Linker16);
                NCvdbv.LargeImage = LoadBitmap(Properties.Resources.Parameter_Linker32);
                if ((RFToolsAvailable)) {
                    NCvdbv.SetContextualHelp(ContextHelpPath);
                }
                PushButton SRF = panel2020.AddItem(NCvdbv) as PushButton;
            }


            if (ShowDraftXLButton) {
                PushButtonData Pdbv = new PushButtonData("DraftXL", "DraftXL", MyAssemblyPath, "Revit.GARRILOR.UpdateDXL");
                Pdbv.ToolTip = "Convert Excel File to Revit Drafting View or CAD File";
                Pdbv.Image = LoadBitmap(Properties.Resources.DraftXL16);
                Pdbv.LargeImage = LoadBitmap(Properties.Resources.DraftXL32);
                if ((RFToolsAvailable)) {
                    Pdbv.SetContextualHelp(ContextHelpPath);
                }
                PushButton NRF = panel2020.AddItem(Pdbv) as PushButton;
            }

            if (ShowElementTagButton) {
                PushButtonData Etv = new PushButtonData("ElementTag", "Element\nTagger", MyAssemblyPath, "Revit.GARRILOR.UpdateElementTag");
                Etv.ToolTip = "Tag all elements in multiple views and define preset tags with preset offsets.";
                Etv.Image = LoadBitmap(Properties.Resources.ElementTagger16);
                Etv.LargeImage = LoadBitmap(Properties.Resources.ElementTagger32);
                if ((RFToolsAvailable)) {
                    Etv.SetContextualHelp(ContextHelpPath);
                }
                PushButton ODD = panel2020.AddItem(Etv) as PushButton;
            }


            if (ShowQuickClashButton) {
                PushButtonData Ccvbv = new PushButtonData("QuickClash", "Display\nClashes", MyAssemblyPath, "Revit.GARRILOR.UpdateQuickClash");
                Ccvbv.ToolTip = "Display clashes in sheets and views.  Generator a report of clashes in each sheet/view.";
                Ccvbv.LargeImage = LoadBitmap(Properties.Resources.Clash32);
                Ccvbv.Image = LoadBitmap(Properties.Resources.Clash16);
                if ((RFToolsAvailable)) {
                    Ccvbv.SetContextualHelp(ContextHelpPath);
                }
                PushButton GRF = panel2020.AddItem(Ccvbv) as PushButton;
            }

            if (ShowProjectFolderButton) {
                PushButtonData Fcvbv = new PushButtonData("OpenProjectFolder", "Project\nFolder", MyAssemblyPath, "Revit.GARRILOR.UpdateOpenProjectFolder");
                Fcvbv.ToolTip = "Open Project Folder";
                Fcvbv.Image = LoadBitmap(Properties.Resources.folder16);
                Fcvbv.LargeImage = LoadBitmap(Properties.Resources.folder32);
                if ((RFToolsAvailable)) {
                    Fcvbv.SetContextualHelp(ContextHelpPath);
                }
                PushButton PRF = panel2020.AddItem(Fcvbv) as PushButton;
            }


            if (ShowGenerateRVTNWCButton) {
                PushButtonData Gcvbv = new PushButtonData("ExportRVTNWC", "RVT/NWC\nExport", MyAssemblyPath, "Revit.GARRILOR.UpdateModelExport");
                Gcvbv.ToolTip = "Export model and/or links to a backup folder.  Works with BIM360 projects.";
                Gcvbv.Image = LoadBitmap(Properties.Resources.RvtExport16);
                Gcvbv.LargeImage = LoadBitmap(Properties.Resources.RvtExport32);
                if ((RFToolsAvailable)) {
                    Gcvbv.SetContextualHelp(ContextHelpPath);
                }
                PushButton TRF = panel2020.AddItem(Gcvbv) as PushButton;
            }

            if (ShowRFAutomatorButton) {
                PushButtonData Gcvbv = new PushButtonData("RFAutomator", "RF\nAutomator", MyAssemblyPath, "Revit.GARRILOR.UpdateRunRFAutomator");
                Gcvbv.ToolTip = "Schedule automation tasks to run at a set time or on a recurring schedule.";  
                Gcvbv.Image = LoadBitmap(Properties.Resources.RFAutomator16);
                Gcvbv.LargeImage = LoadBitmap(Properties.Resources.RFAutomator32);
                if ((RFToolsAvailable)) {
                    Gcvbv.SetContextualHelp(ContextHelpPath);
                }
                PushButton TRF = panel2020.AddItem(Gcvbv) as PushButton;
            }

            if (ShowCSRunnerButton) {
                PushButtonData Dcv = new PushButtonData("RunCS", "Run  C#\nCode", MyAssemblyPath, "Revit.GARRILOR.UpdateCSRunner");
                Dcv.ToolTip = "Load and run your own C# code.  Example code is provided to edit and learn from.";
                Dcv.Image = LoadBitmap(Properties.Resources.CSLogo16);
                Dcv.LargeImage = LoadBitmap(Properties.Resources.CSLogo32);
                if ((RFToolsAvailable)) {
                    Dcv.SetContextualHelp(ContextHelpPath);
                }
                PushButton SRF = panel2020.AddItem(Dcv) as PushButton;
            }

            if (ShowRayCastButton | ShowZoomSelectionButton | ShowCADLinkButton) {
                PulldownButtonData IQ = new PulldownButtonData("RayCastTools", "Ray Cast Tools");
                IQ.ToolTip = "Cast vector rays to find closest geometry for moving or hosting.";
                IQ.Image = LoadBitmap(Properties.Resources.RaytraceCreator16);
                IQ.LargeImage = LoadBitmap(Properties.Resources.RaytraceCreator32);
                if ((RFToolsAvailable)) {
                    IQ.SetContextualHelp(ContextHelpPath);
                }

                PushButtonData FI = new PushButtonData("ZoomSelection", "Zoom Selection", MyAssemblyPath, "Revit.GARRILOR.UpdateShowSelection");
                FI.ToolTip = "Zoom to fit around current selected elements";
                FI.Image = LoadBitmap(Properties.Resources.magnify16);
                FI.LargeImage = LoadBitmap(Properties.Resources.magnify32);
                if ((RFToolsAvailable)) {
                    FI.SetContextualHelp(ContextHelpPath);
                }

                PulldownButtonData CIiQ = new PulldownButtonData("CADLinkTools", "CAD Link Tools");
                CIiQ.ToolTip = "Reload or Open a CAD Link for Editing.";
                CIiQ.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                CIiQ.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                if ((RFToolsAvailable)) {
                    CIiQ.SetContextualHelp(ContextHelpPath);
                }

                PulldownButton STNLRF = null;
                PulldownButton NTRF = null;
                if (ShowRayCastButton & ShowZoomSelectionButton & ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(IQ, FI, CIiQ);

                    STNLRF = RaytraceButtonGroup[0] as PulldownButton;
                    var ZoomHomeButtonGroup_Button = RaytraceButtonGroup[1] as PushButton;
                    NTRF = RaytraceButtonGroup[2] as PulldownButton;

                } else if ((ShowRayCastButton & ShowZoomSelectionButton != false) && !ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(IQ, FI);

                    STNLRF = RaytraceButtonGroup[0] as PulldownButton;
                    var ZoomHomeButtonGroup_Button = RaytraceButtonGroup[1] as PushButton;
                } else if (ShowRayCastButton & !ShowZoomSelectionButton & !ShowCADLinkButton) {
                    STNLRF = panel2020.AddItem(IQ) as PulldownButton;
                } else if ((ShowRayCastButton & !ShowZoomSelectionButton) && ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(IQ, CIiQ);
                    STNLRF = RaytraceButtonGroup[0] as PulldownButton;
                    NTRF = RaytraceButtonGroup[1] as PulldownButton;
                } else if ((!ShowRayCastButton && ShowZoomSelectionButton != false) && ShowCADLinkButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> RaytraceButtonGroup = panel2020.AddStackedItems(FI, CIiQ);
                    var ZoomHomeButtonGroup_Button = RaytraceButtonGroup[0] as PushButton;
                    NTRF = RaytraceButtonGroup[1] as PulldownButton;
                } else if (!ShowRayCastButton && ShowZoomSelectionButton != false && !ShowCADLinkButton) {
                    PushButton WTRRT = panel2020.AddItem(FI) as PushButton;
                } else if (!ShowRayCastButton & !ShowZoomSelectionButton & ShowCADLinkButton) {
                    NTRF = panel2020.AddItem(CIiQ) as PulldownButton;
                }


                if ((ShowCADLinkButton)) {
                    PushButtonData DOT = new PushButtonData("OpenCADLink", "Open CAD Link", MyAssemblyPath, "Revit.GARRILOR.UpdateOpenSelectedLink");
                    DOT.ToolTip = "Open selected linked CAD file for editing.";
                    DOT.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                    DOT.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                    if ((RFToolsAvailable)) {
                        DOT.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton WNTF5 = NTRF.AddPushButton(DOT);
                    PushButtonData TKNT = new PushButtonData("ReloadCADLink", "Reload CAD Link", MyAssemblyPath, "Revit.GARRILOR.UpdateReloadCADLink");
                    TKNT.ToolTip = "Reload selected CAD link.";
                    TKNT.LargeImage = LoadBitmap(Properties.Resources.LinkCAD32);
                    TKNT.Image = LoadBitmap(Properties.Resources.LinkCAD16);
                    if ((RFToolsAvailable)) {
                        TKNT.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton UNFG2 = NTRF.AddPushButton(TKNT);
                }


                if ((ShowRayCastButton)) {
                    PushButtonData UGW = new PushButtonData("RayCastMoveDown", "Ray Cast Move - Down", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceMoveDown");
                    UGW.ToolTip = "Move element down to nearest surface (e.g. Roof or Site Topography).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                    UGW.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveDown32red);
                    UGW.Image = LoadBitmap(Properties.Resources.RaytraceMoveDown16red);
                    if ((RFToolsAvailable)) {
                        UGW.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton GRF2 = STNLRF.AddPushButton(UGW);
                    PushButtonData ETM = new PushButtonData("RayCasteMoveUp", "Ray Cast Move - Up", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceMoveUp");
                    ETM.ToolTip = "Move element up to nearest surface (e.g. Ceiling or Floor).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                    ETM.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveUp32red);
                    ETM.Image = LoadBitmap(Properties.Resources.RaytraceMoveUp16red);
                    if ((RFToolsAvailable)) {
                        ETM.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton DRF = STNLRF.AddPushButton(ETM);
                    PushButtonData TJF = new PushButtonData("RayCastMoveToClosestWall", "Ray Cast Move - Closest Wall", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceMoveToClosestWall");
                    TJF.ToolTip = "Move element to nearest wall.";
                    TJF.LargeImage = LoadBitmap(Properties.Resources.RaytraceMoveLeftRight32);
                    TJF.Image = LoadBitmap(Properties.Resources.RaytraceMoveLeftRight16);
                    if ((RFToolsAvailable)) {
                        TJF.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton VRF = STNLRF.AddPushButton(TJF);
                    PushButtonData RUT = new PushButtonData("RayCastElementCopy", "Ray Cast Element Copy: Windows", MyAssemblyPath, "Revit.GARRILOR.UpdateRaytraceCopyWindows");
                    RUT.ToolTip = "Energy Modeling Tool: Copy windows from linked model to walls in current model.";
                    RUT.LargeImage = LoadBitmap(Properties.Resources.CopyWindows32);
                    RUT.Image = LoadBitmap(Properties.Resources.CopyWindows16);
                    if ((RFToolsAvailable)) {
                        RUT.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton WRF = STNLRF.AddPushButton(RUT);
                }
            }

            string RFCircuitingPanel = "MEP Tools";
            Autodesk.Revit.UI.RibbonPanel panelcktR = null;
            if (ShowCircuitingButton | ShowFreeMoveButton | ShowSpaceAndZoneToolsButton) {
                //Create a separate container
                panelcktR = application.CreateRibbonPanel(RFToolbarName, RFCircuitingPanel);
            }


            if (ShowCircuitingButton | ShowFreeMoveButton | ShowSpaceAndZoneToolsButton) {
                PulldownButtonData FIQSG = new PulldownButtonData("Circuiting", "Circuiting");
                FIQSG.ToolTip = "Circuiting Tools";
                FIQSG.Image = LoadBitmap(Properties.Resources.CktMove16);
                FIQSG.LargeImage = LoadBitmap(Properties.Resources.CktMove32);
                if ((RFToolsAvailable)) {
                    FIQSG.SetContextualHelp(ContextHelpPath);
                }

                PushButtonData ERG = new PushButtonData("FreeMove", "Free Move", MyAssemblyPath, "Revit.GARRILOR.UpdateFreeMove");
                ERG.ToolTip = ("Move elements freely without losing circuit information.  NOTE: Certain constraints set within the family editor may prevent some types of elements from being moved away from their host.");
                ERG.Image = LoadBitmap(Properties.Resources.move16);
                ERG.LargeImage = LoadBitmap(Properties.Resources.move32);
                if ((RFToolsAvailable)) {
                    ERG.SetContextualHelp(ContextHelpPath);
                }

                PushButtonData ITIG = new PushButtonData("SpaceAndZoneTools", "Space And Zone Tools", MyAssemblyPath, "Revit.GARRILOR.UpdateSpaceAndZoneTools");
                ITIG.Image = LoadBitmap(Properties.Resources.RFLogo16);
                ITIG.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                ITIG.ToolTip = "Tools for creating and naming spaces and zones.";
                if ((RFToolsAvailable)) {
                    ITIG.SetContextualHelp(ContextHelpPath);
                }

                PulldownButton PPRF = null;
                if ((ShowCircuitingButton & ShowFreeMoveButton & ShowSpaceAndZoneToolsButton)) {
                    IList<Autodesk.Revit.UI.RibbonItem> CktButtonGroup = panelcktR.AddStackedItems(FIQSG, ERG, ITIG);
                    PPRF = CktButtonGroup[0] as PulldownButton;
                } else if (ShowCircuitingButton && ShowFreeMoveButton != false && !ShowSpaceAndZoneToolsButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> CktButtonGroup = panelcktR.AddStackedItems(FIQSG, ERG);
                    PPRF = CktButtonGroup[0] as PulldownButton;
                } else if (ShowCircuitingButton & !ShowFreeMoveButton & !ShowSpaceAndZoneToolsButton) {
                    PPRF = panelcktR.AddItem(FIQSG) as PulldownButton;
                } else if ((ShowCircuitingButton & !ShowFreeMoveButton) && ShowSpaceAndZoneToolsButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> CktButtonGroup = panelcktR.AddStackedItems(FIQSG, ITIG);
                    PPRF = CktButtonGroup[0] as PulldownButton;
                } else if ((!ShowCircuitingButton && ShowFreeMoveButton != false) && ShowSpaceAndZoneToolsButton) {
                    IList<Autodesk.Revit.UI.RibbonItem> CktButtonGroup = panelcktR.AddStackedItems(ERG, ITIG);
                } else if (!ShowCircuitingButton && ShowFreeMoveButton != false && !ShowSpaceAndZoneToolsButton) {
                    PushButton VSF = panelcktR.AddItem(ERG) as PushButton;
                } else if (!ShowCircuitingButton && !ShowFreeMoveButton && ShowSpaceAndZoneToolsButton) {
                    PushButton ZQF = panelcktR.AddItem(ITIG) as PushButton;
                }

                if ((ShowCircuitingButton)) {
                    PushButton YRF = PPRF.AddPushButton(new PushButtonData("RemoveFromCkt", "Remove From Circuit", MyAssemblyPath, "Revit.GARRILOR.UpdateRemoveFromCkt"));
                    YRF.ToolTip = "Remove selected elements from circuits";
                    YRF.Image = LoadBitmap(Properties.Resources.Disconnect16);
                    YRF.LargeImage = LoadBitmap(Properties.Resources.Disconnect32);
                    if ((RFToolsAvailable)) {
                        YRF.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton ISRF = PPRF.AddPushButton(new PushButtonData("MergeCkts", "Merge/Move Circuits", MyAssemblyPath, "Revit.GARRILOR.UpdateMergeCkts"));
                    ISRF.ToolTip = "Merge selected circuits or move all circuits to a new panel";
                    ISRF.Image = LoadBitmap(Properties.Resources.CktMove16);
                    ISRF.LargeImage = LoadBitmap(Properties.Resources.CktMove32);
                    if ((RFToolsAvailable)) {
                        ISRF.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton YVG = PPRF.AddPushButton(new PushButtonData("CktNameAndRating", "SPARE Rating/Rename", MyAssemblyPath, "Revit.GARRILOR.UpdateCktNameAndRating"));
                    YVG.ToolTip = "Capitalize SPARE and SPACE names in schedules and set default breaker rating to 20A.";
                    YVG.Image = LoadBitmap(Properties.Resources.RFLogo16);
                    YVG.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                    if ((RFToolsAvailable)) {
                        YVG.SetContextualHelp(ContextHelpPath);
                    }
                    PushButton JWF = PPRF.AddPushButton(new PushButtonData("CreateHomeRuns", "Create Home Runs", MyAssemblyPath, "Revit.GARRILOR.UpdateHomeRunCreator"));
                    JWF.ToolTip = "Create a home run for each circuit in the view.";
                    JWF.Image = LoadBitmap(Properties.Resources.HomeRunCreate16);
                    JWF.LargeImage = LoadBitmap(Properties.Resources.HomeRunCreate32);
                    if ((RFToolsAvailable)) {
                        JWF.SetContextualHelp(ContextHelpPath);
                    }
                }
            }


            //Create Settings Panel
            if ((RFToolsAvailable)) {
                string RFSettingsPanel = "Settings";
                Autodesk.Revit.UI.RibbonPanel TJV = application.CreateRibbonPanel(RFToolbarName, RFSettingsPanel);

                if ((ShowGetUpdatesButton)) {
                    PushButtonData SCR = new PushButtonData("Updates", "Get Updates", this.GetType().Assembly.Location, "Revit.GARRILOR.ManualUpdatesCheck");
                    PushButton WCR = TJV.AddItem(SCR) as PushButton;
                    WCR.ToolTip = "Check for updates.";
                    WCR.LargeImage = LoadBitmap(Properties.Resources.RF_Download32);
                    WCR.Image = LoadBitmap(Properties.Resources.RF_Download16);
                    WCR.SetContextualHelp(ContextHelpPath);
                }

                PushButtonData DTR = new PushButtonData("Customize", "Customize\nToolbar", MyAssemblyPath, "Revit.GARRILOR.ConfigureToolbar");
                PushButton XCR = TJV.AddItem(DTR) as PushButton;
                XCR.ToolTip = "Show/Hide Tools and Buttons.";
                XCR.LargeImage = LoadBitmap(Properties.Resources.Survey32);
                XCR.Image = LoadBitmap(Properties.Resources.Survey16);
                XCR.SetContextualHelp(ContextHelpPath);

                if ((ShowLicensingButton)) {
                    PushButtonData KFF = new PushButtonData("License", "Licensing/\nActivation", MyAssemblyPath, "Revit.GARRILOR.UpdateLicenseInfo");
                    PushButton KWF = TJV.AddItem(KFF) as PushButton;
                    KWF.ToolTip = "View or activate your license information."; 
                    KWF.LargeImage = LoadBitmap(Properties.Resources.key32);
                    KWF.Image = LoadBitmap(Properties.Resources.key16);
                    KWF.SetContextualHelp(ContextHelpPath);
                }

                PushButtonData filterPData = new PushButtonData("Documentation", "Documentation", this.GetType().Assembly.Location, "Revit.GARRILOR.DocumentationOpen");
                PushButton APBC = TJV.AddItem(filterPData) as PushButton;
                APBC.ToolTip = "Show/Hide Tools and Buttons.";
                APBC.LargeImage = LoadBitmap(Properties.Resources.book32);
                APBC.Image = LoadBitmap(Properties.Resources.RFLogo16);
                APBC.SetContextualHelp(ContextHelpPath);

                if ((System.Environment.UserDomainName.ToUpper().Contains("EXAMPLECORP")))
                {
                    if (System.Environment.UserName == "devuser")
                    {
                        PushButtonData BREWH = new PushButtonData("TestButton", "Test\nButton", MyAssemblyPath, "Revit.GARRILOR.UpdateOtherTool2");
                        PushButton TYW = TJV.AddItem(BREWH) as PushButton;
                        TYW.ToolTip = "Caution: Only press if you know what you are doing.";
                        TYW.LargeImage = LoadBitmap(Properties.Resources.RFLogo32);
                        TYW.Image = LoadBitmap(Properties.Resources.RFLogo16);
                        TYW.SetContextualHelp(ContextHelpPath);
                    }
                }
            }
        }
        #region Convert Photo To BitmapSource

        [System.Runtime.InteropServices.DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        private System.Windows.Media.Imaging.BitmapSource LoadBitmap(System.Drawing.Bitmap source) {
            IntPtr hBitmap = source.GetHbitmap();
            try {
                return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
            } finally {
                DeleteObject(hBitmap);
            }
        }
        #endregion

        public void CheckRibbonUpdates() {


            DateTime LocalTime;
            DateTime NetworkTime;
            LocalTime = new System.DateTime();
            NetworkTime = new System.DateTime();

            string LocalAddinNetworkPathFiles = null;
            string NetworkAddinNetworkPathFiles = null;

            string MyAppData = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
            string MyAppFilesPath = MyAppData + @"\Autodesk\Revit\Addins\2020\ContosoToolsForRevit2020.bundle\";

            string LocalUpdateEXE = null;
            LocalUpdateEXE = MyAppFilesPath + @"Contents\UpdateUI2020.exe";

            string NetworkUpdateEXE = null;
            NetworkUpdateEXE = "";

            string AddinNetworkPathIniPath = null;
            if (System.Environment.UserDomainName.ToUpper() == "EXAMPLECORPSH") {
                AddinNetworkPathIniPath = "\\\\files-sh.example\\Data\\STANDARDS\\Revit\\Tools\\AddIns\\_Installer\\RFToolsShanghai.ini";
            } else {
                AddinNetworkPathIniPath = "\\\\files.example\\Revit\\Tools\\AddIns\\_Installer\\RFTools.ini";
            }

            if (File.Exists(AddinNetworkPathIniPath)) {
                //Copy file to local hard drive
                try {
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
                        System.IO.File.Copy(NetworkUpdateEXE, LocalUpdateEXE, true);
                    }
                }

                //Do EXE If The Update On The Network Share Is Newer
                if (File.Exists(LocalUpdateEXE)) {
                    bool UpdaterStarted = false;
                    LocalAddinNetworkPathFiles = MyAppFilesPath + @"Contents\2020Ribbon.dll";
                    NetworkAddinNetworkPathFiles = PathToCheck + "2020Ribbon.dll";
                    LocalTime = File.GetLastWriteTime(LocalAddinNetworkPathFiles);

                    if (File.Exists(NetworkAddinNetworkPathFiles)) {
                        NetworkTime = File.GetLastWriteTime(NetworkAddinNetworkPathFiles);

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

        public static string ReadValueFromIni(string ParameterName, string INIPathToRead) {
            string ParameterNameToReturn;
            ParameterNameToReturn = "";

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

        static string UserAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        static string AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        static string MyDocsPath = Environment.GetFolderPath((Environment.SpecialFolder.Personal));

    }
}
