// Stand-in for the ERP client's UI API: the event arguments the client hands to the add-on. They are
// interfaces because the add-on framework (004) wraps them in its own classes that implement them; the
// client raises them as one ClientEvent (at the end of this file).
using System.Collections;

namespace SAPbouiCOM
{
    public interface ItemEvent
    {
        bool ActionSuccess { get; }
        bool Action_Success { get; }
        bool BeforeAction { get; }
        bool Before_Action { get; }
        int CharPressed { get; }
        string ColUID { get; }
        BoEventTypes EventType { get; }
        int FormMode { get; }
        int FormType { get; }
        int FormTypeCount { get; }
        string FormTypeEx { get; }
        string FormUID { get; }
        bool InnerEvent { get; }
        bool ItemChanged { get; }
        string ItemUID { get; }
        BoModifiersEnum Modifiers { get; }
        int PopUpIndicator { get; }
        int Row { get; }
    }

    public interface IChooseFromListEvent
    {
        bool ActionSuccess { get; }
        bool Action_Success { get; }
        bool BeforeAction { get; }
        bool Before_Action { get; }
        int CharPressed { get; }
        string ChooseFromListUID { get; }
        string ColUID { get; }
        BoEventTypes EventType { get; }
        int FormMode { get; }
        int FormType { get; }
        int FormTypeCount { get; }
        string FormTypeEx { get; }
        string FormUID { get; }
        bool InnerEvent { get; }
        bool ItemChanged { get; }
        string ItemUID { get; }
        BoModifiersEnum Modifiers { get; }
        int PopUpIndicator { get; }
        int Row { get; }
        DataTable SelectedObjects { get; }
    }

    public interface MenuEvent
    {
        bool BeforeAction { get; }
        bool InnerEvent { get; }
        string MenuUID { get; }
    }

    public interface BusinessObjectInfo
    {
        bool ActionSuccess { get; }
        bool BeforeAction { get; }
        BoEventTypes EventType { get; }
        string FormTypeEx { get; }
        string FormUID { get; }
        string ObjectKey { get; }
        string Type { get; }
    }

    public interface ContextMenuInfo
    {
        bool ActionSuccess { get; }
        bool BeforeAction { get; }
        string ColUID { get; }
        BoEventTypes EventType { get; }
        string FormUID { get; }
        string ItemUID { get; }
        void RemoveFromContent(object menuId);
        int Row { get; }
    }

    public interface PrintEventInfo
    {
        bool ActionSuccess { get; }
        bool BeforeAction { get; }
        string ColUID { get; }
        bool DraftDoc { get; }
        BoEventTypes EventType { get; }
        string FormUID { get; }
        string ItemUID { get; }
        void MarkAsPrinted();
        int NumberOfCopies { get; }
        bool Printed { get; }
        BoPrintEventTypes PrintEventType { get; }
        string ReportCode { get; }
        string ReportTemplate { get; }
        int Row { get; }
        bool WithPrinterPreferences { get; }
    }

    public interface ReportDataInfo
    {
        bool ActionSuccess { get; }
        bool BeforeAction { get; }
        string ColUID { get; }
        BoEventTypes EventType { get; }
        string FormUID { get; }
        int GetPageCount();
        string GetReportData(int lPageNum = 0, int lNumOfPages = 1, bool bWithProperties = false);
        int GetReportSize();
        string ItemUID { get; }
        void RegisterForReport(bool bWithProperties);
        string ReportCode { get; }
        string ReportTemplate { get; }
        int Row { get; }
    }

    public interface ProgressBarEvent
    {
        bool ActionSuccess { get; }
        bool BeforeAction { get; }
        BoProgressBarEventTypes EventType { get; }
    }

    /// <summary>Event filters: declared for the framework, which builds them; the client keeps them.</summary>
    public class EventFilters
    {
        private readonly ArrayList filters = new ArrayList();

        public EventFilter Add(BoEventTypes EventType)
        {
            var f = new EventFilter(EventType);
            filters.Add(f);
            return f;
        }

        /// <summary>True when a filter holds the event type and either names no form type or names this one.</summary>
        internal bool Passes(BoEventTypes eventType, string formType)
        {
            foreach (EventFilter f in filters)
                if (f.EventType == eventType && (f.FormTypes.Count == 0 || f.FormTypes.Contains(formType))) return true;
            return false;
        }
    }

    public class EventFilter
    {
        internal readonly ArrayList FormTypes = new ArrayList();

        internal EventFilter(BoEventTypes eventType) { EventType = eventType; }

        internal BoEventTypes EventType { get; private set; }

        public void AddEx(string FormType) { FormTypes.Add(FormType); }
    }

    /// <summary>
    /// What the client raises: an item event (also a choose-from-list event), a menu event, a form data
    /// event or a right-click, by the members each kind has.
    /// </summary>
    internal sealed class ClientEvent : ItemEvent, IChooseFromListEvent, MenuEvent, BusinessObjectInfo, ContextMenuInfo
    {
        public bool ActionSuccess { get; set; }
        public bool Action_Success { get { return ActionSuccess; } }
        public bool BeforeAction { get; set; }
        public bool Before_Action { get { return BeforeAction; } }
        public int CharPressed { get; set; }
        public string ChooseFromListUID { get; set; }
        public string ColUID { get; set; }
        public BoEventTypes EventType { get; set; }
        public int FormMode { get; set; }
        public int FormType { get { int t; return int.TryParse(FormTypeEx, out t) ? t : 0; } }
        public int FormTypeCount { get; set; }
        public string FormTypeEx { get; set; }
        public string FormUID { get; set; }
        public bool InnerEvent { get; set; }
        public bool ItemChanged { get; set; }
        public string ItemUID { get; set; }
        public BoModifiersEnum Modifiers { get; set; }
        public int PopUpIndicator { get; set; }
        public int Row { get; set; }
        public DataTable SelectedObjects { get; set; }
        public string MenuUID { get; set; }
        public string ObjectKey { get; set; }
        public string Type { get; set; }
        /// <summary>
        /// The body is empty, so the menu ID is ignored and nothing is taken off the right-click
        /// menu, unlike the client's UI API, where this call removes that menu entry from the
        /// context menu being opened.
        /// </summary>
        public void RemoveFromContent(object menuId) { }

        /// <summary>The same event as its after-event.</summary>
        internal ClientEvent After(bool success)
        {
            var e = (ClientEvent)MemberwiseClone();
            e.BeforeAction = false;
            e.ActionSuccess = success;
            return e;
        }
    }
}
