' Wraps a SAPbouiCOM application and a SAPbobsCOM company, handles every application event through
' WithEvents fields, wraps each payload in a B1 object and re-raises it as this class's own event.
' A higher-level AddonEvent is also raised for save clicks in add or update mode, successful
' system form loads, B1FormList events and ShowForm calls. Application event handlers turn
' exceptions into status bar errors. Choose-from-list item events can copy the first selected
' value into the bound data source. The rest of the class offers helpers for recordsets, forms,
' menus, messages, last errors and transactions.
Imports SAPbouiCOM
Imports SAPbobsCOM


Namespace B1AddonBase
Public Class AddonBase


#Region "Members"
    ''' <summary>
    ''' Set only by GetInstance; later GetInstance calls ignore their arguments and return this
    ''' object. The constructor is public, so instances built with New are not stored here.
    ''' </summary>
    Private Shared MyInstance As AddonBase

#End Region
#Region "Properties"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to this object; assigning another
    ''' application moves the handlers to it.
    ''' </summary>
    Public WithEvents SBOApp As SAPbouiCOM.Application


    Public WithEvents SBOCompany As SAPbobsCOM.Company


    ''' <summary>
    ''' Its B1ListFormEvent is forwarded by B1Formlist_B1ListFormEvent as an AddonEvent with
    ''' BaseEventType et_FormListEvent.
    ''' </summary>
    Public WithEvents B1Formlist As SAPBoAddon.B1FormList.B1FormList
#End Region
#Region "Events"
    ''' <summary>
    ''' Raised for a save click before action, a system form load after action, B1FormList events
    ''' and ShowForm in st_CommonWindows mode; subscribers tell these apart by BaseEventType.
    ''' </summary>
    Public Event AddonEvent(ByVal pVal As AddonEvent, ByRef BubbleEvent As Boolean)
    Public Event B1AppEvent(ByVal EventType As B1AppEventTypes)
    Public Event B1FormDataEvent(ByVal BusinessObjectInfo As B1BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event B1ItemEvent(ByVal FormUID As String, ByVal pVal As B1ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event B1MenuEvent(ByVal pVal As B1MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event B1PrintEvent(ByVal eventInfo As B1PrintEventInfo, ByRef BubbleEvent As Boolean)
    Public Event B1ProgressBarEvent(ByVal pVal As B1ProgressBarEvent, ByRef BubbleEvent As Boolean)
    Public Event B1ReportDataEvent(ByVal eventInfo As B1ReportDataInfo, ByRef BubbleEvent As Boolean)
    Public Event B1RightClickEvent(ByVal eventInfo As B1ContextMenuInfo, ByRef BubbleEvent As Boolean)
    Public Event B1StatusBarEvent(ByVal Text As String, ByVal MessageType As B1StatusBarMessageType)


    ''' <summary>
    ''' Raised by FormChooseFormListEvent both before the list opens and after a selection; after a
    ''' selection, subscribers can set AutoFillValue, MatrixAutoFillValue and AffectsFormMode on the
    ''' object to steer the autofill that follows.
    ''' </summary>
    Public Event B1ChooseListEvent(ByVal pVal As B1ChooseFormList, ByRef BubbleEvent As Boolean)

#End Region
#Region "Constructors"
    ''' <summary>
    ''' The application and company are assigned first because the form list and the object factory
    ''' are built from them; assigning the WithEvents fields also hooks all handlers at once.
    ''' </summary>
    Public Sub New(ByVal SBO_Application As SAPbouiCOM.Application, ByVal SBO_Company As SAPbobsCOM.Company)

        SBOApp = SBO_Application
        SBOCompany = SBO_Company
        B1Formlist = New B1FormList.B1FormList(SBOApp, SBOCompany)


        _FactoryB1Objects = New B1Objects.FactoryB1Objects(SBOCompany)

    End Sub
#End Region
#Region "Factory functions"
    ''' <summary>
    ''' No return type is declared, so the result is Object and callers must cast it to AddonBase.
    ''' </summary>
    Public Shared Function GetInstance(ByVal SBO_Application As SAPbouiCOM.Application, ByVal SBO_Company As SAPbobsCOM.Company)
        If MyInstance Is Nothing Then
            MyInstance = New AddonBase(SBO_Application, SBO_Company)
        End If
        Return MyInstance
    End Function

    ''' <summary>
    ''' Untyped, so the company name comes back as Object.
    ''' </summary>
    Public ReadOnly Property CompanyName
        Get
            Return SBOCompany.CompanyName
        End Get
    End Property
#End Region
#Region "Call Back Functions"

    ''' <summary>
    ''' Every application event handler follows this pattern: wrap the payload, raise the matching
    ''' event, and report any exception from wrapping or from a subscriber on the status bar, so it
    ''' does not propagate out of the handler.
    ''' </summary>
    Private Sub SBOApp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOApp.AppEvent
        Dim pVal As B1AppEventTypes
        Try
            pVal = New B1AppEventTypes(EventType)
            RaiseEvent B1AppEvent(pVal)

        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO AppEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Private Sub SBOApp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.FormDataEvent
        Dim pVal As B1BusinessObjectInfo
        Try
            pVal = New B1BusinessObjectInfo(BusinessObjectInfo)
            RaiseEvent B1FormDataEvent(pVal, BubbleEvent)
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO FormDataEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


    ''' <summary>
    ''' One item event can raise up to three events in a fixed order: AddonEvent, B1ItemEvent, then
    ''' B1ChooseListEvent. BubbleEvent is passed ByRef to each, so a cancellation set by an earlier
    ''' subscriber is seen by the later ones.
    ''' </summary>
    Private Sub SBOApp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOApp.ItemEvent


        Try

            If pVal.BeforeAction Then
                ' Item "1" pressed before action gives a cancellable et_FormDataSave with
                ' BeforeEvent True; the same press in OK or find mode raises no AddonEvent. The
                ' plain And evaluates both sides, unlike AndAlso.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "1" AndAlso (pVal.FormMode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or pVal.FormMode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                    Dim oAddonEvent As New AddonEvent
                    oAddonEvent.ActionSucess = False
                    oAddonEvent.BaseEventType = EnumBaseEventType.et_FormDataSave
                    oAddonEvent.BeforeEvent = True
                    oAddonEvent.EventSign = EnumBaseEventType.et_FormDataSave.ToString
                    oAddonEvent.FormUID = FormUID
                    oAddonEvent.FormType = pVal.FormTypeEx
                    RaiseAddonEvent(oAddonEvent, BubbleEvent)
                End If
            Else
                ' AndAlso ensures the form is looked up only for successful after-action form
                ' loads, and only system forms produce et_FormLoad.
                If pVal.ActionSuccess AndAlso pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD AndAlso SBOApp.Forms.Item(FormUID).IsSystem Then
                    Dim oAddonEvent As New AddonEvent
                    oAddonEvent.ActionSucess = True
                    oAddonEvent.BaseEventType = EnumBaseEventType.et_FormLoad
                    oAddonEvent.BeforeEvent = False
                    oAddonEvent.EventSign = EnumBaseEventType.et_FormLoad.ToString
                    oAddonEvent.FormUID = FormUID
                    oAddonEvent.FormType = pVal.FormTypeEx
                    RaiseAddonEvent(oAddonEvent, BubbleEvent)
                End If
            End If
            ' Raised for every item event, including those that already produced an AddonEvent
            ' above.
            Dim pp As New B1ItemEvent(pVal)
            RaiseEvent B1ItemEvent(FormUID, pp, BubbleEvent)
            ' Runs after B1ItemEvent subscribers, so a BubbleEvent they set to False stops the
            ' after-action autofill.
            If pVal.EventType = BoEventTypes.et_CHOOSE_FROM_LIST Then
                FormChooseFormListEvent(pp, BubbleEvent)
            End If
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO ItemEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Private Sub SBOApp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOApp.MenuEvent
        Try
            Dim pp As New B1MenuEvent(pVal)
            RaiseEvent B1MenuEvent(pp, BubbleEvent)
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO MenuEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Private Sub SBOApp_PrintEvent(ByRef eventInfo As SAPbouiCOM.PrintEventInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.PrintEvent
        Try
            Dim pp As New B1PrintEventInfo(eventInfo)
            RaiseEvent B1PrintEvent(pp, BubbleEvent)
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO PrintEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Private Sub SBOApp_ProgressBarEvent(ByRef pVal As SAPbouiCOM.ProgressBarEvent, ByRef BubbleEvent As Boolean) Handles SBOApp.ProgressBarEvent
        Try
            Dim pp As New B1ProgressBarEvent(pVal)
            RaiseEvent B1ProgressBarEvent(pp, BubbleEvent)
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO ProgressBarEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Private Sub SBOApp_ReportDataEvent(ByRef eventInfo As SAPbouiCOM.ReportDataInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.ReportDataEvent
        Try
            Dim pp As New B1ReportDataInfo(eventInfo)
            RaiseEvent B1ReportDataEvent(pp, BubbleEvent)
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO ReportDataEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Private Sub SBOApp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.RightClickEvent
        Try
            Dim pp As New B1ContextMenuInfo(eventInfo)
            RaiseEvent B1RightClickEvent(pp, BubbleEvent)
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO RightClickEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Private Sub SBOApp_StatusBarEvent(ByVal Text As String, ByVal MessageType As SAPbouiCOM.BoStatusBarMessageType) Handles SBOApp.StatusBarEvent
        Try
            Dim pp As New B1StatusBarMessageType(MessageType)
            RaiseEvent B1StatusBarEvent(Text, pp)
        Catch ex As Exception
            StatusBarMessage(ex.Message + " SBO StatusBarEvent failed.", SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


    ''' <summary>
    ''' Stamps the base event type onto the incoming object before forwarding, so AddonEvent
    ''' subscribers see et_FormListEvent whatever the form list set.
    ''' </summary>
    Private Sub B1Formlist_B1ListFormEvent(ByVal pVal As SAPBoAddon.B1FormList.B1FormListEvents, ByRef BubbleEvent As Boolean) Handles B1Formlist.B1ListFormEvent
        Try
            pVal.BaseEventType = EnumBaseEventType.et_FormListEvent
            RaiseAddonEvent(pVal, BubbleEvent)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Before action it only raises B1ChooseListEvent. After action it raises the event and may
    ''' then write the first selected row into the data source bound to the edit text or matrix
    ''' column, and may switch the form to update mode. Any exception is rethrown with a suffix and
    ''' ends up on the status bar through SBOApp_ItemEvent.
    ''' </summary>
    Private Sub FormChooseFormListEvent(ByVal pVal As B1ItemEvent, ByRef BubbleEvent As Boolean)
        Dim objCol As SAPbouiCOM.Column
        Dim objDatabind As SAPbouiCOM.DataBind
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        Dim oEditText As SAPbouiCOM.EditText
        Dim oB1Formlist As B1ChooseFormList
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim ItemEvent As SAPbouiCOM.IChooseFromListEvent
        Dim Choose As SAPbouiCOM.ChooseFromList
        Dim oForm As SAPbouiCOM.Form
        Dim oData As SAPbouiCOM.DataTable
        Dim oUserDataSource As SAPbouiCOM.UserDataSource
        Try
            oForm = SBOApp.Forms.Item(pVal.FormUID)
            ' Events with no item UID, and forms whose TypeEx is "4000", are ignored completely.
            If String.IsNullOrEmpty(pVal.ItemUID) Then Return
            If oForm.TypeEx = "4000" Then Return
            ItemEvent = pVal.ItemEvent

            Choose = oForm.ChooseFromLists.Item(ItemEvent.ChooseFromListUID)
            oB1Formlist = New B1ChooseFormList(ItemEvent, Choose)
            If ItemEvent.BeforeAction Then
                RaiseEvent B1ChooseListEvent(oB1Formlist, BubbleEvent)
            Else
                ' The after-action path stops when an earlier subscriber cancelled, nothing was
                ' selected, or the form is in find mode; in those cases subscribers get no
                ' after-action call.
                If Not BubbleEvent Then Return
                oData = ItemEvent.SelectedObjects
                If oData Is Nothing Then Return
                If oData.Rows.Count < 1 Then Return
                If oForm.Mode = BoFormMode.fm_FIND_MODE Then Return
                RaiseEvent B1ChooseListEvent(oB1Formlist, BubbleEvent)

                ' System forms are never autofilled, and AutoFillValue False skips both the edit
                ' text and the matrix branches, along with the mode change.
                If oForm.IsSystem Then Return
                If Not oB1Formlist.AutoFillValue Then Return
                If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                    oEditText = oForm.Items.Item(pVal.ItemUID).Specific
                    ' A field bound to both table and alias writes into that DB data source at its
                    ' current offset. A field with an alias but no table is treated as a user data
                    ' source named by the alias. Anything else returns here, which also skips the
                    ' form mode change.
                    If (oEditText.DataBind.TableName <> "" And oEditText.DataBind.Alias <> "" And oEditText.ChooseFromListAlias <> "") Then
                        oDBDataSource = oForm.DataSources.DBDataSources.Item(oEditText.DataBind.TableName)
                        ' Only row 0 of SelectedObjects is read, so with several selections only
                        ' the first is copied.
                        oDBDataSource.SetValue(oEditText.DataBind.Alias, oDBDataSource.Offset, oData.GetValue(oEditText.ChooseFromListAlias, 0))
                    ElseIf (oEditText.DataBind.TableName = "" And oEditText.DataBind.Alias <> "" And oEditText.ChooseFromListAlias <> "") Then
                        oUserDataSource = oForm.DataSources.UserDataSources.Item(oEditText.DataBind.Alias)
                        oUserDataSource.ValueEx = oData.GetValue(oEditText.ChooseFromListAlias, 0)
                    Else
                        Return
                    End If
                End If

                ' A matrix also needs MatrixAutoFillValue; a column without both table and alias
                ' is skipped silently, but the mode change below still happens.
                If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX And oB1Formlist.MatrixAutoFillValue Then
                    oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                    objCol = oMatrix.Columns.Item(pVal.ColUID)
                    objDatabind = objCol.DataBind
                    If (objDatabind.TableName <> "" And objDatabind.Alias <> "") Then
                        oDBDataSource = oForm.DataSources.DBDataSources.Item(objDatabind.TableName)
                        ' Matrix rows are 1-based and data source offsets 0-based, so row 3 maps
                        ' to offset 2.
                        oDBDataSource.Offset = pVal.Row - 1
                        ' Loads the row's current cells into the data source first, so SetLineData
                        ' writes back the user's other column edits along with the new value.
                        oMatrix.GetLineData(pVal.Row)
                        oDBDataSource.SetValue(objDatabind.Alias, oDBDataSource.Offset, oData.GetValue(objCol.ChooseFromListAlias, 0))
                        oMatrix.SetLineData(pVal.Row)
                    End If
                End If
                If oB1Formlist.AffectsFormMode Then
                    ' Only OK mode is switched to update, so the user must save the change; add
                    ' and find modes are left as they are.
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        oForm.Mode = BoFormMode.fm_UPDATE_MODE
                    End If
                End If

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message + "ChooseFormList faild. ")
        Finally
            ' Clears the local references whether or not the fill succeeded.
            ItemEvent = Nothing
            Choose = Nothing
            oData = Nothing
            oB1Formlist = Nothing
            oEditText = Nothing
            oDBDataSource = Nothing
            oUserDataSource = Nothing
        End Try
    End Sub


#End Region
#Region "User fucntions"


    ''' <summary>
    ''' Public so other code can raise AddonEvent. BubbleEvent defaults to True, and a caller that
    ''' omits it cannot see a cancellation.
    ''' </summary>
    Public Sub RaiseAddonEvent(ByVal pVal As AddonEvent, Optional ByRef BubbleEvent As Boolean = True)
        Try
            RaiseEvent AddonEvent(pVal, BubbleEvent)
        Catch ex As Exception
            Throw New Exception(ex.Message + " Addon event error.")
        End Try
    End Sub

    ''' <summary>
    ''' With st_CommonWindows, the form type and parameter are sent as et_FormCall with a literal
    ''' False for BubbleEvent, so any change a subscriber makes to it is lost. The other two modes
    ''' search the submenus of menu "51200" or "47616" for a caption of the form
    ''' "&lt;CallFormType&gt; - ..." and activate the first match. For example, "ABC" matches "ABC -
    ''' Orders" but not "ABCD - Orders". Wildcard characters in CallFormType act as Like patterns,
    ''' and no match returns silently.
    ''' </summary>
    Public Sub ShowForm(ByVal CallFormType As String, ByVal parameter As AddonEventParameter, Optional ByVal ShowType As enumShowFormType = enumShowFormType.st_CommonWindows)

        Try
            If ShowType = enumShowFormType.st_CommonWindows Then
                Dim pVal As New AddonEvent(EnumBaseEventType.et_FormCall)
                pVal.FormType = CallFormType
                pVal.Parameter = parameter
                RaiseEvent AddonEvent(pVal, False)
                Return
            End If

            If ShowType = enumShowFormType.st_UserDefineWindow Then
                Dim oMenuItem As SAPbouiCOM.MenuItem
                For i As Integer = 0 To SBOApp.Menus.Item("51200").SubMenus.Count - 1
                    oMenuItem = SBOApp.Menus.Item("51200").SubMenus.Item(CInt(i))
                    If oMenuItem.String Like (CallFormType + " - *") Then
                        oMenuItem.Activate()
                        Return
                    End If
                Next
            End If

            If ShowType = enumShowFormType.st_DefaultForm Then
                Dim oMenuItem As SAPbouiCOM.MenuItem
                For i As Integer = 0 To SBOApp.Menus.Item("47616").SubMenus.Count - 1
                    oMenuItem = SBOApp.Menus.Item("47616").SubMenus.Item(CInt(i))
                    If oMenuItem.String Like (CallFormType + " - *") Then
                        oMenuItem.Activate()
                        Return
                    End If
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Each call creates a new recordset from the company, and the caller owns it.
    ''' </summary>
    Public Function GetRecordset() As SAPbobsCOM.Recordset
        Try
            Return CType(SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Catch ex As Exception
            Throw New Exception(ex.Message + " get recordset failed.")
        End Try
    End Function

    Private _FactoryB1Objects As B1Objects.FactoryB1Objects
    ''' <summary>
    ''' Delegates to the factory built in the constructor; the result is untyped and must be cast by
    ''' the caller.
    ''' </summary>
    Public Function CreateB1Objects(ObjTyps As B1Objects.EnumObjectTypes)
        Return _FactoryB1Objects.CreateB1Objects(ObjTyps)
    End Function

    ''' <summary>
    ''' The lookup by UID fails for an unknown form, and that exception is rethrown to the caller.
    ''' </summary>
    Public Function GetB1Form(ByVal formUID As String) As SAPbouiCOM.Form
        Try
            Return SBOApp.Forms.Item(formUID)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetActiveForm() As SAPbouiCOM.Form
        Try
            Return SBOApp.Forms.ActiveForm
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public ReadOnly Property Forms() As SAPbouiCOM.Forms
        Get
            Return SBOApp.Forms
        End Get
    End Property

    Public ReadOnly Property Menus() As SAPbouiCOM.Menus
        Get
            Return SBOApp.Menus
        End Get
    End Property

    ''' <summary>
    ''' Defaults to a short success message; the event handlers above pass smt_Error.
    ''' </summary>
    Public Sub StatusBarMessage(ByVal Text As String, Optional ByVal MsgType As SAPbouiCOM.BoStatusBarMessageType = BoStatusBarMessageType.smt_Success, Optional ByVal seconds As SAPbouiCOM.BoMessageTime = BoMessageTime.bmt_Short)
        SBOApp.StatusBar.SetText(Text, seconds, MsgType)
    End Sub

    ''' <summary>
    ''' Any value returned by SBOApp.MessageBox is discarded, so callers cannot tell which button
    ''' was clicked.
    ''' </summary>
    Public Sub Messagebox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Bt1Caption As String = "OK", Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "")
        SBOApp.MessageBox(Text, DefaultBtn, Bt1Caption, Btn2Caption, Btn3Caption)
    End Sub


    Public Function GetLastErrorDescription() As String
        GetLastErrorDescription = SBOCompany.GetLastErrorDescription
    End Function
    Public Function GetLastErrorCode() As String
        GetLastErrorCode = SBOCompany.GetLastErrorCode
    End Function
    Public Function GetLastError() As String
        ' Joins code and description with " - ", for example "5 - some text".
        GetLastError = SBOCompany.GetLastErrorCode & " - " & SBOCompany.GetLastErrorDescription
    End Function


    ''' <summary>
    ''' Does nothing if a transaction is already open, so nested callers share the outer
    ''' transaction, and the first EndTransaction ends it for all of them.
    ''' </summary>
    Public Sub StartTransaction()
        If Not SBOCompany.InTransaction Then _
            SBOCompany.StartTransaction()
    End Sub

    ''' <summary>
    ''' Does nothing when no transaction is open; the option passed decides whether the open
    ''' transaction is committed or rolled back.
    ''' </summary>
    Public Sub EndTransaction(ByVal BoWfTransOpt As SAPbobsCOM.BoWfTransOpt)
        If SBOCompany.InTransaction Then _
            SBOCompany.EndTransaction(BoWfTransOpt)
    End Sub


#End Region
End Class
End Namespace
