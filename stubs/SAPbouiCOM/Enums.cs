// Stand-in for the ERP client's UI API: the enumerations the project's code names that 001's own
// declarations (001_.../src/SAPbouiCOM) leave out. Member names are the ones the code uses; values are
// the stand-in's own (masks where the code combines them).
namespace SAPbouiCOM
{
    public enum BoAppEventTypes { aet_ShutDown = 1, aet_CompanyChanged = 2, aet_LanguageChanged = 3, aet_ServerTerminition = 4 }
    public enum BoAutoFormMode { }
    public enum BoAutoManagedAttr { }
    public enum BoConditionOperation { co_EQUAL = 1 }
    public enum BoDataType { dt_DATE = 0, dt_SHORT_TEXT = 1, dt_LONG_TEXT = 2 }

    public enum BoEventTypes
    {
        et_ITEM_PRESSED = 1,
        et_COMBO_SELECT = 5,
        et_VALIDATE = 10,
        et_CLICK = 6,
        et_DOUBLE_CLICK = 7,
        et_MATRIX_LINK_PRESSED = 8,
        et_FORM_LOAD = 16,
        et_FORM_UNLOAD = 17,
        et_FORM_ACTIVATE = 18,
        et_FORM_CLOSE = 19,
        et_CHOOSE_FROM_LIST = 27,
        et_FORM_DATA_ADD = 52,
        et_FORM_DATA_UPDATE = 53,
        et_FORM_DATA_LOAD = 55,
        et_RIGHT_CLICK = 66,
    }

    public enum BoFormBorderStyle { }

    public enum BoFormMode
    {
        fm_FIND_MODE = 0,
        fm_OK_MODE = 1,
        fm_UPDATE_MODE = 2,
        fm_ADD_MODE = 3,
        fm_VIEW_MODE = 4,
        fm_PRINT_MODE = 5,
        fm_EDIT_MODE = 6,
        fm_NONE_MODE = 7,
    }

    public enum BoFormStateEnum { }
    public enum BoLanguages { ln_Chinese = 15 }
    public enum BoLinkedObject { lf_ProductionOrder = 202 }
    public enum BoModeVisualBehavior { }
    public enum BoModifiersEnum { mt_SHIFT = 1, mt_CTRL = 2 }
    public enum BoPickerType { pt_None = 0, pt_Calc = 1 }
    public enum BoPrintEventTypes { }
    public enum BoProgressBarEventTypes { }
}
