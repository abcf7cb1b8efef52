// Stand-in for the Revit 2020 API (Autodesk.Revit.*), the host program that is not rebuilt here.
// It holds only the types and members that the three parts call, with Revit's own names, signatures
// and enum values. It is plain: it keeps what it is given (documents, schemas, ribbon items, event
// handlers, posted commands) so that the add-in's code runs on it. Members marked "host" are not
// Revit's API: the host example (stubs/RevitHost) uses them to do Revit's part.
using System;
using System.Collections.Generic;

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Manual = 1 }
    public enum RegenerationOption { Manual = 1 }
    public enum JournalingMode { UsingCommandData = 0, NoCommandData = 1 }

    [AttributeUsage(AttributeTargets.Class)]
    public class TransactionAttribute : Attribute
    {
        public TransactionAttribute(TransactionMode mode) { }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public class RegenerationAttribute : Attribute
    {
        public RegenerationAttribute(RegenerationOption option) { }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public class JournalingAttribute : Attribute
    {
        public JournalingAttribute(JournalingMode mode) { }
    }
}

namespace Autodesk.Revit.DB
{
    public class ElementSet { }

    public class Element
    {
        private readonly List<ExtensibleStorage.Entity> entities = new List<ExtensibleStorage.Entity>();

        public ExtensibleStorage.Entity GetEntity(ExtensibleStorage.Schema schema)
        {
            foreach (var entity in entities)
                if (entity.Schema.GUID == schema.GUID) return entity;
            return new ExtensibleStorage.Entity();
        }

        public void SetEntity(ExtensibleStorage.Entity entity)
        {
            entities.RemoveAll(e => e.Schema.GUID == entity.Schema.GUID);
            entities.Add(entity);
        }
    }

    public class ProjectInfo : Element { }

    public class ModelPath
    {
        private readonly Guid projectGuid, modelGuid;
        internal readonly string UserVisiblePath;

        internal ModelPath(string userVisiblePath, bool serverPath, Guid projectGuid, Guid modelGuid)
        {
            UserVisiblePath = userVisiblePath;
            ServerPath = serverPath;
            this.projectGuid = projectGuid;
            this.modelGuid = modelGuid;
        }

        public bool ServerPath { get; }
        public Guid GetProjectGUID() => projectGuid;
        public Guid GetModelGUID() => modelGuid;
    }

    public static class ModelPathUtils
    {
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) => path.UserVisiblePath;
    }

    public class Document
    {
        /// <summary>host: a model opened from pathName, not workshared.</summary>
        public Document(ApplicationServices.Application application, string pathName)
        {
            Application = application;
            PathName = pathName;
        }

        public ApplicationServices.Application Application { get; }
        public string PathName { get; }
        public bool IsWorkshared => false;
        public bool IsModelInCloud => false;
        public ProjectInfo ProjectInformation { get; } = new ProjectInfo();
        public ModelPath GetWorksharingCentralModelPath() => null;
        public ModelPath GetCloudModelPath() => null;
    }
}

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public enum AccessLevel { Public = 1, Vendor = 2 }

    public class Field
    {
        internal Field(string name) { FieldName = name; }
        public string FieldName { get; }
    }

    public class FieldBuilder
    {
        internal FieldBuilder() { }
    }

    public class Schema
    {
        internal readonly Dictionary<string, Field> Fields = new Dictionary<string, Field>();
        /// <summary>The schemas finished in this session, as Revit holds them in memory.</summary>
        private static readonly Dictionary<Guid, Schema> InMemory = new Dictionary<Guid, Schema>();
        internal Schema(Guid guid) { GUID = guid; }
        public Guid GUID { get; }
        public static Schema Lookup(Guid guid) => InMemory.TryGetValue(guid, out var schema) ? schema : null;

        internal static Schema Register(Schema schema)
        {
            if (InMemory.ContainsKey(schema.GUID))
                throw new InvalidOperationException("A different Schema with a matching identity already exists.");
            return InMemory[schema.GUID] = schema;
        }
        public Field GetField(string fieldName) => Fields.TryGetValue(fieldName, out var field) ? field : null;
    }

    public class SchemaBuilder
    {
        private readonly Schema schema;
        public SchemaBuilder(Guid guid) { schema = new Schema(guid); }
        public SchemaBuilder SetReadAccessLevel(AccessLevel level) => this;
        public SchemaBuilder SetWriteAccessLevel(AccessLevel level) => this;
        public SchemaBuilder SetVendorId(string vendorId) => this;
        public SchemaBuilder SetSchemaName(string name) => this;

        public FieldBuilder AddSimpleField(string fieldName, Type fieldType)
        {
            schema.Fields[fieldName] = new Field(fieldName);
            return new FieldBuilder();
        }

        public Schema Finish() => Schema.Register(schema);
    }

    public class Entity
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();
        public Entity() { }
        public Entity(Schema schema) { Schema = schema; }
        public Schema Schema { get; }

        public T Get<T>(Field field) =>
            values.TryGetValue(field.FieldName, out var value) ? (T)value : default(T);

        public void Set<T>(Field field, T value) { values[field.FieldName] = value; }
    }
}

namespace Autodesk.Revit.DB.Events
{
    public class DocumentOpenedEventArgs : EventArgs
    {
        internal DocumentOpenedEventArgs(Document document) { Document = document; }
        public Document Document { get; }
    }

    public class ApplicationInitializedEventArgs : EventArgs { }
}

namespace Autodesk.Revit.ApplicationServices
{
    using Autodesk.Revit.DB;
    using Autodesk.Revit.DB.Events;

    public class Application
    {
        /// <summary>host: a Revit session of the given version, e.g. "2020".</summary>
        public Application(string versionNumber) { VersionNumber = versionNumber; }
        public string VersionNumber { get; }
        public string VersionBuild => VersionNumber + "0000_0000(x64)";
        public string Username { get; } = Environment.UserName;
        public string LoginUserId { get; } = "";
        /// <summary>The documents open in a view, the active (last opened) one last.</summary>
        public List<Document> Documents { get; } = new List<Document>();
    }

    public class ControlledApplication
    {
        private readonly Application application;
        public ControlledApplication(Application application) { this.application = application; }
        public string VersionNumber => application.VersionNumber;
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized;

        /// <summary>host: Revit has finished starting; the sender is the Application, as in Revit.</summary>
        public void RaiseApplicationInitialized() =>
            ApplicationInitialized?.Invoke(application, new ApplicationInitializedEventArgs());

        /// <summary>
        /// host: opens the document and raises DocumentOpened. In a view it becomes the active one;
        /// without (opened through the API) the active document stays as it was.
        /// </summary>
        public void RaiseDocumentOpened(Document document, bool inView = true)
        {
            if (inView) application.Documents.Add(document);
            DocumentOpened?.Invoke(application, new DocumentOpenedEventArgs(document));
        }
    }
}

namespace Autodesk.Revit.UI
{
    using Autodesk.Revit.ApplicationServices;
    using Autodesk.Revit.DB;

    public enum Result { Succeeded = 0, Failed = -1 }
    public enum ExternalEventRequest { Accepted = 0 }
    public enum ContextualHelpType { Url = 2 }

    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public class ExternalEvent
    {
        /// <summary>host: every event created in this session, for the idle loop to run.</summary>
        public static readonly List<ExternalEvent> Created = new List<ExternalEvent>();
        private ExternalEvent(IExternalEventHandler handler) { Handler = handler; }
        /// <summary>host: the handler given to Create.</summary>
        public IExternalEventHandler Handler { get; }
        /// <summary>host: raised and not yet run.</summary>
        public bool IsPending { get; set; }

        public static ExternalEvent Create(IExternalEventHandler handler)
        {
            var created = new ExternalEvent(handler);
            Created.Add(created);
            return created;
        }

        public ExternalEventRequest Raise()
        {
            IsPending = true;
            return ExternalEventRequest.Accepted;
        }
    }

    public class RevitCommandId
    {
        private RevitCommandId(string name) { Name = name; }
        public string Name { get; }
        public static RevitCommandId LookupCommandId(string name) => string.IsNullOrEmpty(name) ? null : new RevitCommandId(name);
    }

    public class ExternalCommandData
    {
        public UIApplication Application { get; set; }
    }

    public class UIDocument
    {
        public UIDocument(Document document) { Document = document; }
        public Document Document { get; }
    }

    public class UIApplication
    {
        public UIApplication(Application application) { Application = application; }
        public Application Application { get; }

        public UIDocument ActiveUIDocument =>
            Application.Documents.Count == 0 ? null : new UIDocument(Application.Documents[Application.Documents.Count - 1]);

        /// <summary>host: the commands posted in this session, in order.</summary>
        public static readonly List<RevitCommandId> PostedCommands = new List<RevitCommandId>();
        public void PostCommand(RevitCommandId commandId) { PostedCommands.Add(commandId); }
    }

    public class ContextualHelp
    {
        public ContextualHelp(ContextualHelpType helpType, string helpPath) { }
    }

    public abstract class RibbonItemData
    {
        protected RibbonItemData(string name) { Name = name; }
        public string Name { get; }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public ContextualHelp ContextualHelp { get; private set; }
        public void SetContextualHelp(ContextualHelp help) { ContextualHelp = help; }
    }

    public abstract class ButtonData : RibbonItemData
    {
        protected ButtonData(string name, string text) : base(name) { }
        public System.Windows.Media.ImageSource Image { get; set; }
        public System.Windows.Media.ImageSource LargeImage { get; set; }
    }

    public class PushButtonData : ButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text) { }
    }

    public class PulldownButtonData : ButtonData
    {
        public PulldownButtonData(string name, string text) : base(name, text) { }
    }

    public class RibbonItem
    {
        internal RibbonItem(RibbonItemData data)
        {
            Name = data.Name;
            ToolTip = data.ToolTip;
            LongDescription = data.LongDescription;
            ContextualHelp = data.ContextualHelp;
        }
        public string Name { get; }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public ContextualHelp ContextualHelp { get; private set; }
        public void SetContextualHelp(ContextualHelp help) { ContextualHelp = help; }

        internal static RibbonItem From(RibbonItemData data) =>
            data is PushButtonData push ? new PushButton(push) : (RibbonItem)new PulldownButton((PulldownButtonData)data);
    }

    public class RibbonButton : RibbonItem
    {
        internal RibbonButton(ButtonData data) : base(data)
        {
            Image = data.Image;
            LargeImage = data.LargeImage;
        }
        public System.Windows.Media.ImageSource Image { get; set; }
        public System.Windows.Media.ImageSource LargeImage { get; set; }
    }

    public class PushButton : RibbonButton
    {
        internal PushButton(PushButtonData data) : base(data) { }
    }

    public class PulldownButton : RibbonButton
    {
        internal PulldownButton(PulldownButtonData data) : base(data) { }
        public PushButton AddPushButton(PushButtonData buttonData) => new PushButton(buttonData);
    }

    public class RibbonPanel
    {
        private readonly List<RibbonItem> items = new List<RibbonItem>();
        internal RibbonPanel(string name) { Name = name; }
        public string Name { get; }
        public IList<RibbonItem> GetItems() => items;

        public RibbonItem AddItem(RibbonItemData itemData)
        {
            var item = RibbonItem.From(itemData);
            items.Add(item);
            return item;
        }

        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2) =>
            new List<RibbonItem> { AddItem(item1), AddItem(item2) };

        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2, RibbonItemData item3) =>
            new List<RibbonItem> { AddItem(item1), AddItem(item2), AddItem(item3) };
    }

    public class UIControlledApplication
    {
        /// <summary>host: the panels of each tab created, by tab name.</summary>
        public readonly Dictionary<string, List<RibbonPanel>> Tabs = new Dictionary<string, List<RibbonPanel>>();
        public UIControlledApplication(ControlledApplication application) { ControlledApplication = application; }
        public ControlledApplication ControlledApplication { get; }

        public void CreateRibbonTab(string tabName)
        {
            if (Tabs.ContainsKey(tabName)) throw new ArgumentException("Tab " + tabName + " already exists.");
            Tabs[tabName] = new List<RibbonPanel>();
        }

        public RibbonPanel CreateRibbonPanel(string tabName, string panelName)
        {
            var panel = new RibbonPanel(panelName);
            Tabs[tabName].Add(panel);
            return panel;
        }
    }
}
