// Stand-in for the ERP client (the host of the add-on), in-process: the connection to it (SboGuiApi),
// its one Application (forms, menus, the events it raises), the client's Company (login context for
// the DI API, the shared DI company), the status bar and the message box. Status-bar texts and message
// boxes are written to standard output; a message box answers its default button. Once the add-on has
// its Application, the user's gestures are read from standard input (Commands.cs). The client is
// logged on as the user named by appSetting CompanyUser (the ERP's default user "manager" when none is set).
using System;
using System.Configuration;

namespace SAPbouiCOM
{
    public class SboGuiApi
    {
        private static string connectionString;

        /// <summary>Attaches to the running client; the connection string is taken as it is given.</summary>
        public void Connect(string sConnectionString)
        {
            if (string.IsNullOrEmpty(sConnectionString)) throw new ArgumentException("No connection string.");
            connectionString = sConnectionString;
        }

        public Application GetApplication(int Index = -1)
        {
            if (connectionString == null) throw new InvalidOperationException("Not connected to the client: call Connect first.");
            Commands.Start();
            return Application.Instance;
        }
    }

    public class SboGuiApiClass : SboGuiApi
    {
    }

    public delegate void _IApplicationEvents_ItemEventEventHandler(string FormUID, ref ItemEvent pVal, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_MenuEventEventHandler(ref MenuEvent pVal, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_AppEventEventHandler(BoAppEventTypes EventType);
    public delegate void _IApplicationEvents_FormDataEventEventHandler(ref BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_RightClickEventEventHandler(ref ContextMenuInfo eventInfo, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_PrintEventEventHandler(ref PrintEventInfo eventInfo, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_ReportDataEventEventHandler(ref ReportDataInfo eventInfo, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_ProgressBarEventEventHandler(ref ProgressBarEvent pVal, ref bool BubbleEvent);
    public delegate void _IApplicationEvents_StatusBarEventEventHandler(string Text, BoStatusBarMessageType MessageType);

    public class Application
    {
        internal static readonly Application Instance = new Application();

        private Application()
        {
            Company = new Company();
            StatusBar = new StatusBar(this);
            Forms = new Forms();
            Menus = new Menus(null);
            ClientActions.ClientMenus(Menus);
            Language = BoLanguages.ln_Chinese;
        }

        public Company Company { get; private set; }
        public StatusBar StatusBar { get; private set; }
        public Forms Forms { get; private set; }
        public Menus Menus { get; private set; }
        public BoLanguages Language { get; set; }

        public event _IApplicationEvents_ItemEventEventHandler ItemEvent;
        public event _IApplicationEvents_MenuEventEventHandler MenuEvent;
        public event _IApplicationEvents_AppEventEventHandler AppEvent;
        public event _IApplicationEvents_FormDataEventEventHandler FormDataEvent;
        public event _IApplicationEvents_RightClickEventEventHandler RightClickEvent;
        public event _IApplicationEvents_PrintEventEventHandler PrintEvent;
        public event _IApplicationEvents_ReportDataEventEventHandler ReportDataEvent;
        public event _IApplicationEvents_ProgressBarEventEventHandler ProgressBarEvent;
        public event _IApplicationEvents_StatusBarEventEventHandler StatusBarEvent;

        /// <summary>The button the user presses in the next message box (command "answer"); none: its default button.</summary>
        internal int? Answer;

        /// <summary>Writes the message box to standard output; it answers the button given by "answer", else its default button.</summary>
        public int MessageBox(string Text, int DefaultBtn = 1, string Btn1Caption = "Ok", string Btn2Caption = "", string Btn3Caption = "")
        {
            int pressed = Answer ?? DefaultBtn;
            Answer = null;
            string buttons = string.Join(" ", new[] { Btn1Caption, Btn2Caption, Btn3Caption }.Where0());
            Console.WriteLine("[MessageBox] " + Text + (buttons.Length > 0 ? " [" + buttons + "] -> " + pressed : string.Empty));
            return pressed;
        }

        public void SetStatusBarMessage(string Text, BoMessageTime Seconds = BoMessageTime.bmt_Short, bool IsError = true)
        {
            StatusBar.SetText(Text, Seconds, IsError ? BoStatusBarMessageType.smt_Error : BoStatusBarMessageType.smt_Warning);
        }

        internal void RaiseStatusBarEvent(string text, BoStatusBarMessageType type)
        {
            var handler = StatusBarEvent;
            if (handler != null) handler(text, type);
        }

        /// <summary>The filters last handed in; none: every event reaches the add-on.</summary>
        private EventFilters filters;

        public void SetFilter(EventFilters Filters = null) { filters = Filters; }

        private bool Filtered(ClientEvent e) { return filters != null && !filters.Passes(e.EventType, e.FormTypeEx); }

        /// <summary>Raises an item event; false when a handler answered BubbleEvent False. A filtered-out event is not raised.</summary>
        internal bool RaiseItemEvent(ClientEvent e)
        {
            if (Filtered(e)) return true;
            bool bubble = true;
            var handler = ItemEvent;
            ItemEvent pVal = e;
            if (handler != null) handler(e.FormUID, ref pVal, ref bubble);
            return bubble;
        }

        internal bool RaiseMenuEvent(ClientEvent e)
        {
            bool bubble = true;
            var handler = MenuEvent;
            MenuEvent pVal = e;
            if (handler != null) handler(ref pVal, ref bubble);
            return bubble;
        }

        internal bool RaiseFormDataEvent(ClientEvent e)
        {
            if (Filtered(e)) return true;
            bool bubble = true;
            var handler = FormDataEvent;
            BusinessObjectInfo pVal = e;
            if (handler != null) handler(ref pVal, ref bubble);
            return bubble;
        }

        internal bool RaiseRightClickEvent(ClientEvent e)
        {
            if (Filtered(e)) return true;
            bool bubble = true;
            var handler = RightClickEvent;
            ContextMenuInfo pVal = e;
            if (handler != null) handler(ref pVal, ref bubble);
            return bubble;
        }

        internal void RaiseAppEvent(BoAppEventTypes type)
        {
            var handler = AppEvent;
            if (handler != null) handler(type);
        }

        public dynamic CreateObject(BoCreatableObjectType Type)
        {
            switch (Type)
            {
                case BoCreatableObjectType.cot_MenuCreationParams: return new MenuCreationParams();
                case BoCreatableObjectType.cot_Conditions: return new Conditions();
            }
            throw new NotSupportedException("Object type " + Type + " is not offered by the client stand-in.");
        }

        public void ActivateMenuItem(string MenuUID) { ClientActions.ActivateMenu(MenuUID); }

        private string batchResult = "<Result><errors/></Result>";

        /// <summary>Loads the forms of form XML (see FormXml.cs); a failure is thrown and kept for GetLastBatchResults.</summary>
        public void LoadBatchActions(ref string XmlStr)
        {
            try
            {
                FormXml.Load(XmlStr);
                batchResult = "<Result><errors/></Result>";
            }
            catch (Exception ex)
            {
                batchResult = "<Result><errors><error code=\"-1\" descr=\"" + System.Security.SecurityElement.Escape(ex.Message) + "\"/></errors></Result>";
                throw;
            }
        }

        public string GetLastBatchResults() { return batchResult; }
    }

    /// <summary>The client's company: the logged-on user, the server's clock, the DI login context.</summary>
    public class Company
    {
        private SAPbobsCOM.Company diCompany;

        public string UserName { get { return ConfigurationManager.AppSettings["CompanyUser"] ?? "manager"; } }
        public string ServerDate { get { return DateTime.Today.ToString("yyyy.MM.dd"); } }
        public string ServerTime { get { return DateTime.Now.ToString("HH:mm"); } }

        /// <summary>The context with which a DI company (whose cookie this is) connects as the client's user.</summary>
        public string GetConnectionContext(string bstrCookie)
        {
            string context = SAPbobsCOM.LoginContexts.Issue(bstrCookie, UserName);
            if (context == null) throw new ArgumentException("Unknown cookie: it was not handed out by a DI company.");
            return context;
        }

        /// <summary>The client's own DI company, connected through its login context.</summary>
        public SAPbobsCOM.Company GetDICompany()
        {
            if (diCompany == null)
            {
                var c = new SAPbobsCOM.Company();
                c.SetSboLoginContext(GetConnectionContext(c.GetContextCookie()));
                if (c.Connect() != 0) throw new InvalidOperationException(c.GetLastErrorDescription());
                diCompany = c;
            }
            return diCompany;
        }
    }

    public class StatusBar
    {
        private readonly Application application;

        internal StatusBar(Application application) { this.application = application; }

        /// <summary>Writes the text to standard output and raises the client's StatusBarEvent.</summary>
        public void SetText(string Text, BoMessageTime Seconds = BoMessageTime.bmt_Short, BoStatusBarMessageType Type = BoStatusBarMessageType.smt_Error)
        {
            Console.WriteLine("[StatusBar " + Type.ToString().Substring(4) + "] " + Text);
            application.RaiseStatusBarEvent(Text, Type);
        }
    }

    internal static class Strings
    {
        internal static string[] Where0(this string[] items) { return Array.FindAll(items, s => !string.IsNullOrEmpty(s)); }
    }
}
