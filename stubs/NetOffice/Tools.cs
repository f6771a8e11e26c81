// Stand-in for NetOffice (NetOffice.Tools, NetOffice.OfficeApi, NetOffice.ExcelApi.Tools):
// only the members the add-in calls, plus the IDTExtensibility2 hand-off Excel makes to a COM add-in.
using System;
using System.IO;

namespace NetOffice.Tools
{
    public enum RegistrySaveLocation { CurrentUser = 0, LocalMachine = 1 }
    public enum RegisterErrorMethodKind { Register = 0, UnRegister = 1 }
    public enum ErrorMethodKind { OnStartupComplete = 0, OnDisconnection = 1, OnConnection = 2, OnAddInsUpdate = 3, OnBeginShutdown = 4, GetCustomUI = 5, CTPFactoryAvailable = 6, CreateFactory = 7, CreateCustomAddinInstance = 8 }
    public enum ext_ConnectMode { ext_cm_AfterStartup = 0, ext_cm_Startup = 1, ext_cm_External = 2, ext_cm_CommandLine = 3 }
    public enum ext_DisconnectMode { ext_dm_HostShutdown = 0, ext_dm_UserClosed = 1 }

    public delegate void OnStartupCompleteEventHandler(ref Array custom);
    public delegate void OnDisconnectionEventHandler(ext_DisconnectMode RemoveMode, ref Array custom);

    [AttributeUsage(AttributeTargets.Class)]
    public class COMAddinAttribute : Attribute
    {
        /// <summary>
        /// The three arguments are dropped in this stub, unlike NetOffice, whose attribute keeps
        /// the name, description and load behaviour as properties.
        /// </summary>
        public COMAddinAttribute(string name, string description, int loadBehavior) { }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public class RegistryLocationAttribute : Attribute
    {
        public RegistryLocationAttribute(RegistrySaveLocation value) { }
    }

    /// <summary>Names the manifest resource holding the ribbon XML.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class CustomUIAttribute : Attribute
    {
        public readonly string Value;
        public CustomUIAttribute(string value) { Value = value; }
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class RegisterErrorHandlerAttribute : Attribute { }

    /// <summary>What Excel calls on a COM add-in it loads.</summary>
    public interface IDTExtensibility2
    {
        /// <summary>
        /// The stub declares three of the five methods; the real IDTExtensibility2 also has
        /// OnAddInsUpdate and OnBeginShutdown.
        /// </summary>
        void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom);
        void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom);
        void OnStartupComplete(ref Array custom);
    }
}

namespace NetOffice.OfficeApi
{
    public interface IRibbonControl
    {
        /// <summary>
        /// Only Id is given here; Office's IRibbonControl also has Context and Tag.
        /// </summary>
        string Id { get; }
    }

    /// <summary>Implemented by the host: InvalidateControl tells it to ask the control's callbacks again.</summary>
    public interface IRibbonUI
    {
        /// <summary>
        /// Only InvalidateControl is given here; Office's IRibbonUI also has Invalidate,
        /// InvalidateControlMso, ActivateTab and more.
        /// </summary>
        void InvalidateControl(string controlID);
    }
}

namespace NetOffice.ExcelApi.Tools
{
    using NetOffice.Tools;
    using NetOffice.OfficeApi;

    public class COMAddin : IDTExtensibility2
    {
        protected internal NetOffice.ExcelApi.Application Application { get; private set; }
        protected internal IRibbonUI RibbonUI { get; private set; }

        public event OnStartupCompleteEventHandler OnStartupComplete;
        public event OnDisconnectionEventHandler OnDisconnection;

        void IDTExtensibility2.OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom)
        {
            this.Application = (NetOffice.ExcelApi.Application)Application;
        }

        void IDTExtensibility2.OnStartupComplete(ref Array custom)
        {
            try
            {
                if (OnStartupComplete != null) OnStartupComplete(ref custom);
            }
            catch (Exception exception)
            {
                OnError(ErrorMethodKind.OnStartupComplete, exception);
            }
        }

        void IDTExtensibility2.OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom)
        {
            try
            {
                if (OnDisconnection != null) OnDisconnection(RemoveMode, ref custom);
            }
            catch (Exception exception)
            {
                OnError(ErrorMethodKind.OnDisconnection, exception);
            }
        }

        /// <summary>The ribbon's customUI onLoad callback.</summary>
        public virtual void CustomUI_OnLoad(IRibbonUI ribbonUI)
        {
            RibbonUI = ribbonUI;
        }

        /// <summary>The ribbon XML: the manifest resource named by the class's CustomUIAttribute.</summary>
        public virtual string GetCustomUI(string RibbonID)
        {
            try
            {
                CustomUIAttribute attribute = (CustomUIAttribute)Attribute.GetCustomAttribute(GetType(), typeof(CustomUIAttribute));
                if (attribute == null) return null;
                using (Stream stream = GetType().Assembly.GetManifestResourceStream(attribute.Value))
                {
                    if (stream == null) throw new FileNotFoundException("No resource " + attribute.Value);
                    using (StreamReader reader = new StreamReader(stream))
                        return reader.ReadToEnd();
                }
            }
            catch (Exception exception)
            {
                OnError(ErrorMethodKind.GetCustomUI, exception);
                return null;
            }
        }

        protected virtual void OnError(ErrorMethodKind methodKind, Exception exception) { }
    }
}
