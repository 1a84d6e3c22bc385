using System;
using System.Linq;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// The module's entry, created by the framework when it loads this DLL: it registers every
    /// screen of the module, its menus and its add-on-wide events.
    /// </summary>
    public class B1Console_FreightForwarder : B1BusinessConsole
    {
        /// <summary>
        /// The module needs its schema (installed by Transform) in the company.
        /// </summary>
        public override bool CheckEnvironment()
        {
            if (CheckTableExists("PELVIVIO_FORMTYPES")) return true;
            B1Addon.b.SBOAddOn.StatusBarMessage("FreightForwarder can not be started. Not found table [PELVIVIO_FORMTYPES].", SAPbouiCOM.BoStatusBarMessageType.smt_Warning, SAPbouiCOM.BoMessageTime.bmt_Short);
            return false;
        }

        protected override void RegisterForms()
        {
            foreach (Type screen in GetType().Assembly.GetTypes().Where(t => t.IsSubclassOf(typeof(B1Form)) && !t.IsAbstract))
                Activator.CreateInstance(screen, true);
        }

        protected override void RegisterMenus()
        {
            new B1Menus_FreightForwarder();
        }

        protected override void RegisterOthers()
        {
            new CommonEvents();
        }
    }
}
