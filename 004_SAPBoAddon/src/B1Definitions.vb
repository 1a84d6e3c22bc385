''' <summary>
''' The framework's enums and interfaces that its classes implement, raise and pass on.
''' </summary>
Public Enum frmItemEditMode
    ''' <summary>
    ''' No values are given, so the modes number 0, 1 and 2 in declaration order.
    ''' </summary>
    fe_AddMode
    fe_BrowseMode
    fe_FindMode
End Enum

Public Enum B1FormCallType
    ct_FormItemCall
    ct_Fix
End Enum

''' <summary>
''' The events a screen passes on to its subclasses and helpers.
''' </summary>
Public Interface IB1FormEvents
    ''' <summary>
    ''' Every event here passes BubbleEvent ByRef, so a value a handler sets is what the raiser
    ''' reads once RaiseEvent returns.
    ''' </summary>
    Event B1FormDataEvent(ByVal BusinessObjectInfo As B1AddonBase.B1BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Event B1ItemEvent(ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean)
    Event B1MenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean)
    Event B1PrintEvent(ByVal pVal As B1AddonBase.B1PrintEventInfo, ByRef BubbleEvent As Boolean)
    Event B1ReportDataEvent(ByVal pVal As B1AddonBase.B1ReportDataInfo, ByRef BubbleEvent As Boolean)
    Event B1RightClickEvent(ByVal eventInfo As B1AddonBase.B1ContextMenuInfo, ByRef BubbleEvent As Boolean)
    Event B1ChooseFormListEvent(ByVal pVal As B1AddonBase.B1ChooseFormList, ByRef BubbleEvent As Boolean)
End Interface

Public Interface IB1MenuEvent
    Event B1MenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean)
End Interface

Public Interface IB1Tree
    ''' <summary>
    ''' AcceptChange is ByRef, so the raiser sees whatever value the tree event's handlers leave in
    ''' it.
    ''' </summary>
    Event B1TreeEvent(ByVal pEvent As IB1TreeEvent, ByRef AcceptChange As Boolean)
End Interface

''' <summary>
''' Each event tells where it happened (form, item, column, row, node key, menu), which kind it is,
''' and, through BeforeAction and ActionSuccess, its stage and outcome.
''' </summary>
Public Interface IB1TreeEvent
    ReadOnly Property ActionSuccess As Boolean
    ReadOnly Property BeforeAction As Boolean
    ReadOnly Property ColUID As String
    ReadOnly Property EventType As TreeEventType
    ReadOnly Property FormType As String
    ReadOnly Property FormUID As String
    ReadOnly Property ItemUID As String
    ReadOnly Property MenuUID As String
    ReadOnly Property NodeKeyValue As String
    ReadOnly Property Row As Integer
End Interface

Public Enum TreeEventType
    et_NodeClick
    et_ExpandLine
    et_CollspseLine
    et_RowSelected
    et_MenuClick
End Enum

''' <summary>
''' A tree row's expand state: it has children shown, children hidden, or none.
''' </summary>
Public Enum RowStatus
    rs_COLLAPSE
    rs_COLLAPSE_OPEN
    rs_NA
End Enum

''' <summary>
''' The recordset that B1Objects.FactoryB1Objects hands out.
''' </summary>
Public Interface IRecordset
    ''' <summary>
    ''' An implementer walks the rows with the Move methods and tests BoF and EoF; besides the DI
    ''' API's Fields and Command, it hands the rows out as a System.Data DataTable or
    ''' DataTableReader, or as XML.
    ''' </summary>
    ReadOnly Property BoF() As Boolean
    ReadOnly Property Command() As SAPbobsCOM.Command
    Sub DoQuery(ByVal QueryStr As String)
    ReadOnly Property EoF() As Boolean
    ReadOnly Property Fields() As SAPbobsCOM.Fields
    Function GetAsXML() As String
    Sub MoveFirst()
    Sub MoveLast()
    Sub MoveNext()
    Sub MovePrevious()
    ReadOnly Property RecordCount() As Integer
    Sub SaveToFile(ByVal FileName As String)
    ''' <summary>
    ''' SaveXML takes FileName ByRef while SaveToFile takes it ByVal, so an implementer of SaveXML
    ''' may change the caller's variable.
    ''' </summary>
    Sub SaveXML(ByRef FileName As String)
    ReadOnly Property DataTable() As Data.DataTable
    Function CreateDataTableReader() As Data.DataTableReader
    Function GetFixedSchema() As String
    Function GetFixedXML(ByVal xmlMode As SAPbobsCOM.RecordsetXMLModeEnum) As String
End Interface

Public Class B1FormListServer
End Class

Namespace B1AddonBase
    ''' <summary>
    ''' These thirteen members number 0 to 12 in declaration order, so inserting one in the middle
    ''' renumbers every member after it, and any stored number would then name a different event.
    ''' </summary>
    Public Enum EnumBaseEventType
        et_AddonIsRuning
        et_BusinessToLoad
        et_FormDataSave
        et_FormLoad
        et_FormListEvent
        et_FormCall
        et_FormModeChanged
        et_MatrixAddNewLine
        et_MatrixDeleteLine
        et_FormNextNumber
        et_FormItemEditable
        et_CallPrintServer
        et_MenuAddToB1
    End Enum

    Public Enum enumShowFormType
        st_CommonWindows
        st_UserDefineWindow
        st_DefaultForm
    End Enum

    ''' <summary>
    ''' What an add-on event carries in its Parameter.
    ''' </summary>
    Public Interface AddonEventParameter
    End Interface

    ''' <summary>
    ''' An event that a screen has marked as handled by one of its parts.
    ''' </summary>
    Public Interface IPartFormEvent
        ''' <summary>
        ''' SetAsPart sets the mark, and AsPart reads it back without changing it.
        ''' </summary>
        ReadOnly Property AsPart As Boolean
        Sub SetAsPart()
    End Interface
End Namespace

Namespace B1Objects
    Public Enum EnumObjectTypes
        ot_Recordset
    End Enum
End Namespace

Namespace B1Printer
    Public Interface IB1PrintInfo
        Property FormBrowseBy() As String
        Property FormUID() As String
    End Interface
End Namespace

Namespace B1Assistant
    Public Enum saSortType
        ASC
    End Enum

    Public Enum saDirection
        Up
        Down
    End Enum

    Public Enum SelectedType
        st_ALL
        st_Clear
        st_Inverse
    End Enum
End Namespace

Namespace BoAddonBiz_Authorisation
    ''' <summary>
    ''' MenuAuthorisation.Apply_Authorisation_Menu compares only against NONE, so a menu is added
    ''' for ALL and for READ alike.
    ''' </summary>
    Public Enum auAuthorisationType
        ALL
        READ
        NONE
    End Enum
End Namespace
