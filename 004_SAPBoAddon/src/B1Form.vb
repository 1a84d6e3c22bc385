' Base class for add-on forms in the SAP Business One UI. Each subclass describes one form type in
' FormInfoSetting, and the constructor subscribes the instance to the shared add-on base, so every
' instance sees every event and drops the ones whose form type differs from its own. The event
' handlers point CurrentForm at the form that raised the event, run the built-in behaviour, then
' re-raise the event as a frm_ event for the subclass. The built-in behaviour covers loading the
' form XML, adding and deleting matrix lines, document numbering, pre-save checks and item
' editability per form mode. Many steps are bracketed by a before and an after AddonEvent whose
' BubbleEvent flag lets listeners cancel the step. Per-form user and system variables are kept by
' form UniqueID, so one instance can serve several open forms of its type.
Imports System.Xml
Imports SAPBoAddon.B1Assistant

''' <summary>
''' Subclasses supply InitializeForm, FormInfoSetting, BeforeSaveCheckFormData and
''' FormEditModeChange. The frm_ events below are how a subclass or other code reacts to this form's
''' traffic, and each handler raises them after its built-in handling has run.
''' </summary>
Public MustInherit Class B1Form
    Implements IB1FormEvents
    Implements IB1Tree

    ''' <summary>
    ''' Carries the add-on base events of this form type, except the form call, which is handled
    ''' here. It also carries the events this class builds itself: mode change, matrix line add and
    ''' delete, and item editability. BeforeEvent and ActionSucess tell the before phase from the
    ''' after phase.
    ''' </summary>
    Public Event frm_AddonEvent(ByVal pVal As B1AddonBase.AddonEvent, ByRef BubbleEvent As Boolean)
    Public Event frm_FormDataEvent(ByVal BusinessObjectInfo As B1AddonBase.B1BusinessObjectInfo, ByRef BubbleEvent As Boolean) Implements IB1FormEvents.B1FormDataEvent
    Public Event frm_ItemEvent(ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean) Implements IB1FormEvents.B1ItemEvent
    Public Event frm_MenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean) Implements IB1FormEvents.B1MenuEvent
    Public Event frm_PrintEvent(ByVal pVal As B1AddonBase.B1PrintEventInfo, ByRef BubbleEvent As Boolean) Implements IB1FormEvents.B1PrintEvent
    Public Event frm_ReportDataEvent(ByVal pVal As B1AddonBase.B1ReportDataInfo, ByRef BubbleEvent As Boolean) Implements IB1FormEvents.B1ReportDataEvent
    Public Event frm_RightClickEvent(ByVal eventInfo As B1AddonBase.B1ContextMenuInfo, ByRef BubbleEvent As Boolean) Implements IB1FormEvents.B1RightClickEvent
    Public Event frm_ChooseFormListEvent(ByVal pVal As B1AddonBase.B1ChooseFormList, ByRef BubbleEvent As Boolean) Implements IB1FormEvents.B1ChooseFormListEvent
    ''' <summary>
    ''' Raised only from FormChooseFormListEvent. In the after phase it fires after the chosen value
    ''' has been written to the bound data source.
    ''' </summary>
    Public Event me_ChooseFormListEvent(ByVal pVal As B1AddonBase.B1ChooseFormList, ByRef BubbleEvent As Boolean)


    ''' <summary>
    ''' Selects whether MangerFormVariable creates or removes the per-form variable sets of
    ''' CurrentForm.
    ''' </summary>
    Private Enum enFormConfigVarialbe
        fc_Create
        fc_Remove
        fc_Active
    End Enum

    ''' <summary>
    ''' Declared WithEvents so SBOApp_AppEvent can react to application events; the constructor
    ''' takes it from the shared B1Addon.b.
    ''' </summary>
    Protected WithEvents SBOApp As SAPbouiCOM.Application
    ''' <summary>
    ''' DI API company connection; in this class it is read only by UserSign.
    ''' </summary>
    Protected SBOCompany As SAPbobsCOM.Company

    ''' <summary>
    ''' 基础外挂设置。
    ''' </summary>
    ''' <remarks></remarks>
    Protected WithEvents SBOAddonBase As B1AddonBase.AddonBase

    Private _B1Addon As B1Addon

    ''' <summary>
    ''' Order matters here. FormInfoSetting runs from this base constructor, before any field
    ''' initializer or constructor body of the subclass, so it must fill FormSetting, including
    ''' FormType, from values already available. FormType is read only after it returns and is then
    ''' added to the shared FormTypeList. Building a second instance of the same subclass adds the
    ''' same type to the list again.
    ''' </summary>
    Public Sub New()
        SBOApp = B1Addon.b.SBOApp
        SBOCompany = B1Addon.b.SBOCompany
        SBOAddonBase = B1Addon.b.SBOAddOn
        _B1Addon = B1Addon.b
        SubType = [GetType]()

        ' B1FormSetting receives the concrete runtime subclass type and this instance; its
        ' namespace is then taken from the same runtime type.
        _FormSetting = New B1FormSetting(SubType, Me)
        _FormSetting.MyNameSpace = [GetType]().Namespace
        FormInfoSetting(_FormSetting)
        FormTypeList.Add(FormType)
    End Sub

    Protected Friend ReadOnly Property B1Addon As B1Addon
        Get
            Return _B1Addon
        End Get
    End Property

    ''' <summary>
    ''' The three right-click fields are written by SBOAddon_B1RightClickEvent and read back when a
    ''' later menu event on a form of this type is wrapped into a B1MenuEvent. They keep their
    ''' values until the next right-click on a form of this type.
    ''' </summary>
    Private _RightClick_ItemUID As String
    ''' <summary>
    ''' 鼠标右键ItemUID
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property RightClick_ItemUID As String
        Get
            Return _RightClick_ItemUID
        End Get
    End Property
    Private _RightClick_ColUID As String
    ''' <summary>
    ''' 鼠标右键ColUID
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property RightClick_ColUID As String
        Get
            Return _RightClick_ColUID
        End Get
    End Property
    Private _RightClick_Row As Integer
    ''' <summary>
    ''' 鼠标右键Row
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property RightClick_Row As Integer
        Get
            Return _RightClick_Row
        End Get
    End Property

    Dim _FatherForm As SAPbouiCOM.Form
    ''' <summary>
    ''' Reads the FatherFormUID that LoadFormToB1 stored in the current form's system variables,
    ''' then scans the open forms for that UniqueID. Exit Try leaves the loop with the match and
    ''' skips the reset to Nothing. A UID that matches no open form, or any exception (for instance
    ''' when the form has no system variable set), yields Nothing.
    ''' </summary>
    Protected ReadOnly Property FatherForm As SAPbouiCOM.Form
        Get
            Dim _RtnFatherForm As SAPbouiCOM.Form

            Try
                If CurrentFormSysVarialbes.Item("FatherFormUID").Value IsNot Nothing Then
                    Dim FatherFormUID As String = CurrentFormSysVarialbes.Item("FatherFormUID").Value.ToString()
                    For Each Sform As SAPbouiCOM.Form In SBOApp.Forms
                        If (FatherFormUID = Sform.UniqueID) Then
                            _RtnFatherForm = Sform
                            Exit Try
                        End If
                    Next
                End If
                _RtnFatherForm = Nothing
            Catch ex As Exception
                _RtnFatherForm = Nothing
            End Try
            Return _RtnFatherForm
        End Get
    End Property
    ''' <summary>
    ''' UserSign comes from the DI API company connection and UserCode from the UI API company; both
    ''' are read again on every call.
    ''' </summary>
    Protected ReadOnly Property UserSign As Integer
        Get
            Return SBOCompany.UserSignature
        End Get
    End Property
    Protected ReadOnly Property UserCode As String
        Get
            Return SBOApp.Company.UserName
        End Get
    End Property

    Dim _FormSetting As B1FormSetting
    Protected Property FormSetting As B1FormSetting
        Get
            Return _FormSetting
        End Get
        Set(value As B1FormSetting)
            _FormSetting = value
        End Set
    End Property

    Dim _FormType As String
    Protected ReadOnly Property FormType As String
        Get
            Return FormSetting.FormType
        End Get
    End Property

    ''' <summary>
    ''' Returns the current value of the item that the data browser's BrowseBy names, or an empty
    ''' string when the form has no BrowseBy item. CurrentForm must be set before this is read.
    ''' </summary>
    Protected ReadOnly Property FormBrowseKey As String
        Get
            Dim spKey As String = ""
            If CurrentForm.DataBrowser.BrowseBy <> "" Then
                spKey = B1Assistant.Item.GetValue(CurrentForm, CurrentForm.DataBrowser.BrowseBy).ToString  '获取当前单据主键值
            End If
            Return spKey
        End Get
    End Property

    Dim _FormFile As String
    Protected ReadOnly Property FormFileName As String
        Get
            Return FormSetting.FormFileName
        End Get
    End Property

    Dim _CurrentForm As SAPbouiCOM.Form
    ''' <summary>
    ''' Not tied to one form: the event handlers reassign the backing field at the start of each
    ''' handled event, so it names the form of the event being processed. It may be Nothing after an
    ''' unload, or after a right-click on a form of another type.
    ''' </summary>
    Public ReadOnly Property CurrentForm As SAPbouiCOM.Form
        Get
            Return _CurrentForm
        End Get
    End Property

    ''' <summary>
    ''' Mode seen by the item event handler at the previous event, used to detect mode changes. It
    ''' starts in find mode and is kept per instance, not per form UID, so switching between two
    ''' open forms of this type with different modes also counts as a change.
    ''' </summary>
    Dim _CurrentFormMode As SAPbouiCOM.BoFormMode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
    Private ReadOnly Property CurrentFormMode As SAPbouiCOM.BoFormMode
        Get
            Return _CurrentFormMode
        End Get
    End Property

    ''' <summary>
    ''' Wraps the current form in a new IForm object from B1Objects.Form.NewForm on every read.
    ''' </summary>
    Public ReadOnly Property CurrentFormEx() As SAPbouiCOM.IForm
        Get
            Return B1Objects.Form.NewForm(_CurrentForm)
        End Get
    End Property


    Dim _FormUserVariables As B1FormAddonVariables
    ''' <summary>
    ''' Created on first use for this form type. It holds one B1FormVariables set per open form;
    ''' MangerFormVariable adds the set on form load and removes it on form close.
    ''' </summary>
    Protected ReadOnly Property FormUserVariables As B1FormAddonVariables
        Get
            If (_FormUserVariables Is Nothing) Then
                _FormUserVariables = New B1FormAddonVariables(FormType)
            End If
            Return _FormUserVariables
        End Get
    End Property
    ''' <summary>
    ''' Looks up the set of the form now in CurrentForm by its UniqueID, so CurrentForm must not be
    ''' Nothing.
    ''' </summary>
    Protected ReadOnly Property CurrentFormUserVarialbes() As B1FormVariables
        Get
            Return FormUserVariables.Item(CurrentForm.UniqueID)
        End Get
    End Property

    Dim _FormSystemVariables As B1FormAddonVariables
    ''' <summary>
    ''' A second collection kept apart from the user variables; LoadFormToB1 stores FatherFormUID
    ''' here and FatherForm reads it back.
    ''' </summary>
    Protected ReadOnly Property FormSysVariables As B1FormAddonVariables
        Get
            If (_FormSystemVariables Is Nothing) Then
                _FormSystemVariables = New B1FormAddonVariables(FormType)
            End If
            Return _FormSystemVariables
        End Get
    End Property
    Protected ReadOnly Property CurrentFormSysVarialbes As B1FormVariables
        Get
            Return FormSysVariables.Item(CurrentForm.UniqueID)
        End Get
    End Property


#Region "表单属性"

#End Region


#Region "表单窗体事件"

    ''' <summary>
    ''' InitializeForm is called with the caller's parameter after the form XML is loaded, and with
    ''' Nothing for a system form after its form load. FormEditModeChange runs inside
    ''' FormItemEditableAndValue after the mode's item lists are applied and before the
    ''' always-enable and always-disable lists.
    ''' </summary>
    Protected MustOverride Sub InitializeForm(ByVal InitPar As B1FormInitializePar)
    Protected MustOverride Sub FormInfoSetting(ByVal FormSetting As B1FormSetting)
    ''' <summary>
    ''' Its result overwrites BubbleEvent before an add or update started with the OK button, so
    ''' returning False cancels that save.
    ''' </summary>
    Protected MustOverride Function BeforeSaveCheckFormData() As Boolean
    Protected MustOverride Sub FormEditModeChange(ByVal frmEditMode As frmItemEditMode)
    Protected SubType As Type
    ''' <summary>
    ''' 表单类型列表
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared FormTypeList As New List(Of String)

    ''' <summary>
    ''' Builds a fresh EventFilters set that holds each given event type, restricted to this form
    ''' type, and hands the whole set to the application. Any failure is rethrown with the original
    ''' message appended to a fixed text.
    ''' </summary>
    Protected Sub SetEventFilter(ByVal FormEvents() As SAPbouiCOM.BoEventTypes)
        Try
            Dim oEventFilter As SAPbouiCOM.EventFilter
            Dim oEventFilters As SAPbouiCOM.EventFilters
            oEventFilters = New SAPbouiCOM.EventFilters
            For i = 0 To FormEvents.Length - 1
                oEventFilter = oEventFilters.Add(FormEvents(i))
                oEventFilter.AddEx(FormType)
            Next
            SBOApp.SetFilter(oEventFilters)
        Catch ex As Exception
            Throw New Exception("Set EventFilter failed." + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Only events of this form type pass. A form-call request is acted on in its after phase by
    ''' loading the form, and its before phase is left to other listeners. Every other base event
    ''' type is passed on as frm_AddonEvent. Exceptions, including those rethrown by LoadFormToB1,
    ''' end here as a short status bar error and are not rethrown, so BubbleEvent stays as it was.
    ''' </summary>
    Private Sub SBOAddon_AddonEvent(ByVal pVal As B1AddonBase.AddonEvent, ByRef BubbleEvent As Boolean) Handles SBOAddonBase.AddonEvent
        Try
            If (pVal.FormType <> FormType) Then
                Exit Sub
            End If

            If pVal.BaseEventType = B1AddonBase.EnumBaseEventType.et_FormCall Then '窗体调用
                If pVal.BeforeEvent = True Then

                Else
                    LoadFormToB1(pVal)
                End If
            Else
                RaiseEvent frm_AddonEvent(pVal, BubbleEvent)
            End If
        Catch ex As Exception
            B1Addon.b.SBOAddOn.StatusBarMessage(ex.Message & " Form AddonEvents error.", SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
        End Try
    End Sub

    ''' <summary>
    ''' Passes choose-from-list events of this form type to the subclass without any other handling.
    ''' </summary>
    Private Sub SBOAddonBase_B1ChooseListEvent(ByVal pVal As B1AddonBase.B1ChooseFormList, ByRef BubbleEvent As Boolean) Handles SBOAddonBase.B1ChooseListEvent
        If (pVal.FormTypeEx <> FormType) Then
            Exit Sub
        End If
        RaiseEvent frm_ChooseFormListEvent(pVal, BubbleEvent)
    End Sub
    ''' <summary>
    ''' Points CurrentForm at the form named in the event. Before a data add or update, empty single
    ''' records may be removed by BeforeSaveFixDbDataSourceData. The event is then passed on in both
    ''' phases, also when the browse-mode reset below is skipped.
    ''' </summary>
    Private Sub SBOAddon_B1FormDataEvent(ByVal BusinessObjectInfo As B1AddonBase.B1BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOAddonBase.B1FormDataEvent
        Try
            If (BusinessObjectInfo.FormTypeEx <> FormType) Then
                Exit Sub
            End If
            _CurrentForm = SBOApp.Forms.Item(BusinessObjectInfo.FormUID)
            If BusinessObjectInfo.BeforeAction = True Then
                If BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE Or BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD Then
                    BeforeSaveFixDbDataSourceData()
                End If
            End If
            ' Comparing with the form's own business object type limits the browse-mode reset to
            ' the main object. A successful load or update of another object type leaves item
            ' editability alone.
            If BusinessObjectInfo.Type = CurrentForm.BusinessObject.Type Then
                If BusinessObjectInfo.ActionSuccess = True And BusinessObjectInfo.BeforeAction = False Then
                    '主数据加载后调整
                    If BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Or BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE Then
                        FormItemEditableAndValue(frmItemEditMode.fe_BrowseMode)
                    End If
                End If
            End If
            RaiseEvent frm_FormDataEvent(BusinessObjectInfo, BubbleEvent)
        Catch ex As Exception
            B1Addon.b.SBOAddOn.StatusBarMessage(ex.Message & " Form B1FormDataEvents error.", SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
        End Try
    End Sub
    ''' <summary>
    ''' The shared FormTypeList check drops events of form types that no B1Form handles, and the
    ''' next check keeps only this instance's type.
    ''' </summary>
    Private Sub SBOAddon_B1ItemEvent(ByVal FormUID As String, ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOAddonBase.B1ItemEvent
        Try
            If (Not FormTypeList.Contains(pVal.FormTypeEx)) Then
                Exit Sub
            End If
            If pVal.FormTypeEx <> FormType Then
                Exit Sub
            End If
            '当指向窗体为空时，表示该窗体已经关闭，需要释放窗体


            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD And pVal.BeforeAction = False Then
                _CurrentForm = Nothing
            Else
                _CurrentForm = SBOApp.Forms.Item(pVal.FormUID)
            End If

            If CurrentForm Is Nothing Then

            Else

                ' System forms are not loaded by LoadFormToB1, so their InitializeForm call comes
                ' from their own form load, with Nothing as parameter. The matrix, numbering and
                ' save checks below apply only to add-on forms.
                If CurrentForm.IsSystem Then '针对系统窗体的处理
                    '系统窗体没有加载时，进行其他处理
                    If pVal.BeforeAction = False And pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
                        InitializeForm(Nothing)
                    End If
                Else
                    ' Matrix line automation runs only in add, update or OK mode; find and view
                    ' modes leave the matrices untouched.
                    If pVal.BeforeAction = False And pVal.EventType = SAPbouiCOM.BoEventTypes.et_VALIDATE And pVal.ActionSuccess = True And (CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                        Matrix_AutoAddLine(pVal)
                    End If
                    If pVal.BeforeAction = False And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And (CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                        Matrix_ButtonAddDelLine(pVal)
                    End If

                    '保存后单号处理
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = FormSetting.ButtonOK Then '点击了OK按钮
                        ' On the OK press the number is assigned first, then the matrices are
                        ' checked. The check runs only while no earlier listener has cancelled,
                        ' and a failed check sets BubbleEvent False, which stops the press and
                        ' with it the save.
                        If pVal.BeforeAction = True Then
                            GetFormNextNumber(True)  '处理SAP自带的单号
                            If BubbleEvent = True Then
                                BeforeSaveCheckMatrixData(BubbleEvent)  '检查表格内容是否有值
                            End If
                        ElseIf pVal.BeforeAction = False Then
                            If pVal.ActionSuccess = True Then '当没有要保存的数据时，处理Addon中添加的单号
                                ' pVal.FormMode is the mode at the moment the button was pressed,
                                ' so this branch follows a successful add. The next number is
                                ' fetched without a message and the items are set up for adding
                                ' again.
                                If pVal.FormMode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                    GetFormNextNumber(False)  '更新单号
                                    FormItemEditableAndValue(frmItemEditMode.fe_AddMode)
                                End If
                            End If
                        End If
                    End If

                    If pVal.BeforeAction = True And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        ' Runs after the matrix check above within the same event, so
                        ' BeforeSaveCheckFormData is reached only when that check and earlier
                        ' listeners have let the event through.
                        If pVal.ItemUID = FormSetting.ButtonOK Then '前置保存事件
                            If BubbleEvent = True Then
                                If pVal.FormMode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or pVal.FormMode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                    BubbleEvent = BeforeSaveCheckFormData()
                                End If
                            End If
                        End If
                    End If
                End If

                ' The per-form variable sets live from a successful form load to a successful form
                ' close, keyed by UniqueID.
                If (pVal.BeforeAction = False And pVal.ActionSuccess = True) Then
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
                        MangerFormVariable(enFormConfigVarialbe.fc_Create)
                    End If
                End If
                If (pVal.BeforeAction = False And pVal.ActionSuccess = True) Then
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                        MangerFormVariable(enFormConfigVarialbe.fc_Remove)
                        GC.Collect()
                    End If
                End If


                ' A mode change is found by comparing with the mode stored at the previous item
                ' event. In the before phase the stored mode is updated and then the event is
                ' raised. In the after phase the event is built first and the mode stored just
                ' before raising, so listeners in both phases see the new mode. Example: the
                ' stored mode is OK and the form now reports update, so et_FormModeChanged is
                ' raised once and the stored mode becomes update.
                If pVal.BeforeAction Then
                    If CurrentFormMode <> CurrentForm.Mode Then
                        _CurrentFormMode = CurrentForm.Mode
                        Dim FAevent1 As B1FormEvent = Nothing
                        FAevent1 = CreateFormAddonEvent(B1AddonBase.EnumBaseEventType.et_FormModeChanged)
                        FAevent1.BeforeEvent = pVal.BeforeAction
                        FAevent1.ActionSucess = pVal.ActionSuccess
                        RaiseEvent frm_AddonEvent(FAevent1, BubbleEvent)

                    End If
                Else
                    If CurrentFormMode <> CurrentForm.Mode Then
                        Dim FAevent2 As B1FormEvent = Nothing
                        FAevent2 = CreateFormAddonEvent(B1AddonBase.EnumBaseEventType.et_FormModeChanged)
                        FAevent2.BeforeEvent = pVal.BeforeAction
                        FAevent2.ActionSucess = pVal.ActionSuccess
                        '处理表单模式根据OK方式控制退出的编辑状态
                        _CurrentFormMode = CurrentForm.Mode
                        RaiseEvent frm_AddonEvent(FAevent2, BubbleEvent)
                    End If
                End If
                '触发事件
                RaiseEvent frm_ItemEvent(pVal, BubbleEvent)
            End If
        Catch ex As Exception
            B1Addon.b.SBOAddOn.StatusBarMessage(ex.Message & "Form B1ItemEvents error.", SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events carry no form, so the active form is used, and the event is dropped when there
    ''' is none or it is of another type.
    ''' </summary>
    Private Sub SBOAddon_B1MenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOAddonBase.B1MenuEvent
        Try
            '不是激活的窗体同时未初始化窗体就退出事件返回
            If SBOApp.Forms.ActiveForm Is Nothing Then
                Exit Sub
            End If

            If SBOApp.Forms.ActiveForm.TypeEx <> FormType Then
                Exit Sub
            End If

            _CurrentForm = SBOApp.Forms.ActiveForm
            ' ev carries the item, column and row of the last right-click. It is handed both to
            ' the matrix line handling and to frm_MenuEvent, which is how menu handling knows the
            ' target line.
            Dim ev As New B1AddonBase.B1MenuEvent(pVal, _RightClick_ItemUID, _RightClick_ColUID, _RightClick_Row)

            Select Case CurrentForm.IsSystem

                Case False
                    If pVal.BeforeAction = True Then
                        ' Menu 5890 in its before phase passes the form and the right-clicked item
                        ' UID to B1Assistant.Form.ChangePaneLevelSettingsMatrix.
                        If pVal.MenuUID = "5890" Then
                            B1Assistant.Form.ChangePaneLevelSettingsMatrix(CurrentForm, CStr(ev.ItemUID))
                        End If

                        ' Menus 1292 and 1293 go to AddDelClsCopy_MatrixLine in both phases. That
                        ' method acts on 1293 only in the before phase and on 1292 only in the
                        ' after phase.
                        If BubbleEvent = True And (pVal.MenuUID = "1292" Or pVal.MenuUID = "1293") Then
                            AddDelClsCopy_MatrixLine(ev, BubbleEvent)
                        End If
                    Else
                        If BubbleEvent = True Then
                            ' After the add-document menu the next number is fetched without a
                            ' message. FormItemEditableAndValue in add mode below may fetch it
                            ' again, with a message, when automatic numbering is on.
                            If pVal.MenuUID = "1282" Then '添加单据
                                GetFormNextNumber(False)  '更新添加单据的内码
                            End If
                        End If

                        If BubbleEvent = True And (pVal.MenuUID = "1292" Or pVal.MenuUID = "1293") Then
                            AddDelClsCopy_MatrixLine(ev, BubbleEvent)
                        End If
                    End If
            End Select


            ' Editability follows the new mode for system and add-on forms alike: add mode after
            ' 1282 and 1287, find mode after 1281.
            If pVal.BeforeAction = False Then
                If pVal.MenuUID = "1282" Then
                    '增加单据
                    FormItemEditableAndValue(frmItemEditMode.fe_AddMode)
                End If

                If pVal.MenuUID = "1281" Then
                    '查找单据
                    FormItemEditableAndValue(frmItemEditMode.fe_FindMode)
                End If

                If pVal.MenuUID = "1287" Then
                    '查找后创建所有单据
                    FormItemEditableAndValue(frmItemEditMode.fe_AddMode)
                End If

            End If

            RaiseEvent frm_MenuEvent(ev, BubbleEvent)
        Catch ex As Exception
            B1Addon.b.SBOAddOn.StatusBarMessage(ex.Message & " Form B1MenuEvents error.", SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
        End Try
    End Sub
    ''' <summary>
    ''' The right-click position is stored for the following menu event only when the active form is
    ''' of this type. A right-click on another form type clears CurrentForm but leaves the stored
    ''' position as it was.
    ''' </summary>
    Private Sub SBOAddon_B1RightClickEvent(ByVal eventInfo As B1AddonBase.B1ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles SBOAddonBase.B1RightClickEvent
        Try
            If SBOApp.Forms.ActiveForm IsNot Nothing Then
                If SBOApp.Forms.ActiveForm.TypeEx = FormType Then
                    _CurrentForm = SBOApp.Forms.ActiveForm
                    _RightClick_ItemUID = eventInfo.ItemUID
                    _RightClick_ColUID = eventInfo.ColUID
                    _RightClick_Row = eventInfo.Row
                    RaiseEvent frm_RightClickEvent(eventInfo, BubbleEvent)
                Else
                    _CurrentForm = Nothing
                End If
            End If
        Catch ex As Exception
            B1Addon.b.SBOAddOn.StatusBarMessage(ex.Message & " Form B1RightClickEvents error.", SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
        End Try
    End Sub

#End Region

#Region "窗体加载时调用"
    ''' <summary>
    ''' An authorisation of NONE only shows a warning. Otherwise a before et_FormLoad event lets
    ''' listeners cancel, the form XML is loaded, and an after event reports success and the new
    ''' UniqueID. Only a loaded form becomes CurrentForm, gets the father UID stored and is passed
    ''' to InitializeForm with the caller's parameter. Exceptions go back to SBOAddon_AddonEvent.
    ''' </summary>
    Private Sub LoadFormToB1(ByVal pVal As B1AddonBase.AddonEvent)
        Dim BubbValue As Boolean = True
        Try
            If FormSetting.Authorisation.FormAuthorisationType = BoAddonBiz_Authorisation.auAuthorisationType.NONE Then
                B1Addon.b.SBOAddOn.StatusBarMessage("用户没有权限打开窗体[%0]。".Replace("%0", FormType), SAPbouiCOM.BoStatusBarMessageType.smt_Warning, SAPbouiCOM.BoMessageTime.bmt_Short)
            Else
                Dim Frm_event As B1AddonBase.AddonEvent
                Frm_event = CreateFormAddonEvent(B1AddonBase.EnumBaseEventType.et_FormLoad)
                Raise_AddonBaseEvent(Frm_event, BubbValue) '触发事件
                If BubbValue = True Then
                    Dim oForm As SAPbouiCOM.Form
                    '导入窗体
                    oForm = B1Assistant.Form.LoadToSBOApplciation(FormSetting.FormXmlDocument, B1Addon.b.FolderResource, FormSetting.OpenVisiable, FormSetting.MaxOpenCount)
                    ' BubbValue is reset to False for the after event. When the loader returns
                    ' Nothing, that event reports ActionSucess False and loading stops there.
                    BubbValue = False
                    Frm_event.BeforeEvent = False
                    If oForm Is Nothing Then
                        Frm_event.ActionSucess = False
                    Else
                        Frm_event.ActionSucess = True
                        Frm_event.FormUID = oForm.UniqueID
                    End If

                    Raise_AddonBaseEvent(Frm_event, BubbValue) '触发事件
                    If oForm Is Nothing Then
                        Exit Sub
                    End If

                    _CurrentForm = oForm
                    '排除开发工具窗体
                    If B1Addon.b.RegInfo Then
                    Else
                        ' When RegInfo is False, every form loaded here, except the one type named
                        ' in this literal, gets AuthStrNO appended to its title.
                        If CurrentForm.TypeEx <> "PELVIVIO_SYS_ABOUT" Then '排除声明窗口
                            CurrentForm.Title = CurrentForm.Title & "  —（" & B1Addon.b.AuthStrNO & "）"
                        End If
                    End If

                    '设置关联窗体
                    Dim FI As B1FormInitializePar = pVal.Parameter
                    ' FatherFormUID is stored only when this form already has a system variable
                    ' set. An empty string is stored when no initialize parameter was given, and
                    ' FatherForm reads this entry back.
                    If (CurrentFormSysVarialbes Is Nothing) Then
                    Else

                        Dim pln As New B1FormVariable("FatherFormUID")
                        If (FI Is Nothing) Then
                            pln.Value = String.Empty
                        Else
                            pln.Value = FI.FatherFormUID
                        End If
                        CurrentFormSysVarialbes.Add(pln)
                    End If

                    InitializeForm(pVal.Parameter)
                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected ReadOnly Property ActiveForm As SAPbouiCOM.Form
        Get
            Return SBOApp.Forms.ActiveForm
        End Get
    End Property
    ''' <summary>
    ''' Wraps a choose-from-list item event together with its ChooseFromList object. Before the
    ''' selection the event is only raised to listeners. After it, when BubbleEvent is still True,
    ''' at least one row was chosen and AutoFillValue is set, the ChooseFromListAlias column of the
    ''' first chosen row is written into the edit text's bound source. That source is the DB data
    ''' source at its current offset when a table and an alias are bound, or the user data source
    ''' when only an alias is.
    ''' </summary>
    Private Sub FormChooseFormListEvent(ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean)
        Dim _SBOItemEvent As SAPbouiCOM.IChooseFromListEvent
        Dim _vCFL As SAPbouiCOM.ChooseFromList
        Dim mCFL As B1AddonBase.B1ChooseFormList
        Dim _DT As SAPbouiCOM.DataTable
        Dim _EdetTxt As SAPbouiCOM.EditText
        Dim _UDS As SAPbouiCOM.UserDataSource
        Dim _DBDataSource As SAPbouiCOM.DBDataSource
        Try
            Try
                _SBOItemEvent = pVal.ItemEvent '帮助选定事件
                _vCFL = CurrentForm.ChooseFromLists.Item(_SBOItemEvent.ChooseFromListUID)
                mCFL = New B1AddonBase.B1ChooseFormList(_SBOItemEvent, _vCFL)

                If _SBOItemEvent.BeforeAction = True Then
                    RaiseEvent me_ChooseFormListEvent(mCFL, BubbleEvent)
                Else
                    If BubbleEvent = True Then

                        _DT = _SBOItemEvent.SelectedObjects
                        If Not _DT Is Nothing Then
                            If _DT.Rows.Count > 0 Then

                                If mCFL.AutoFillValue = True Then
                                    If (CurrentForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT) Then
                                        _EdetTxt = CurrentForm.Items.Item(pVal.ItemUID).Specific
                                        If _EdetTxt.DataBind.TableName <> "" And _EdetTxt.DataBind.Alias <> "" Then
                                            _DBDataSource = CurrentForm.DataSources.DBDataSources.Item(_EdetTxt.DataBind.TableName)
                                            _DBDataSource.SetValue(_EdetTxt.DataBind.Alias, _DBDataSource.Offset, _DT.GetValue(_EdetTxt.ChooseFromListAlias, 0))
                                        ElseIf _EdetTxt.DataBind.TableName = "" And _EdetTxt.DataBind.Alias <> "" Then
                                            _UDS = CurrentForm.DataSources.UserDataSources.Item(_EdetTxt.DataBind.Alias)
                                            _UDS.ValueEx = _DT.GetValue(_EdetTxt.ChooseFromListAlias, 0)
                                        Else
                                            ' An edit text bound to neither kind of source ends
                                            ' the method without raising the after event or
                                            ' changing the form mode.
                                            Exit Sub
                                        End If
                                    End If
                                End If

                                RaiseEvent me_ChooseFormListEvent(mCFL, BubbleEvent)

                                ' When the setting says the choice affects the form mode, a form
                                ' in OK mode moves to update mode so the change can be saved.
                                If mCFL.AffectsFormMode Then
                                    If CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                        CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Catch ex As Exception
                ' Inner errors are rethrown with a suffix. The outer Finally drops all the COM
                ' references, on success and on failure alike.
                Throw New Exception(ex.Message & "ChooseFormList faild. ")
            End Try
        Finally
            _SBOItemEvent = Nothing
            _vCFL = Nothing
            _DT = Nothing
            mCFL = Nothing
            _EdetTxt = Nothing
            _DBDataSource = Nothing
            _UDS = Nothing
        End Try
    End Sub
#End Region

#Region "Matix操作事件"
    ''' <summary>
    ''' Handles menus 1292 and 1293 for a right-clicked matrix that has a MatrixSetting.
    ''' AutoAddNewLine is switched off for the duration and restored afterwards, so the branch runs
    ''' whenever MenuAddNewLine is True. Menu 1292 in its after phase appends a line at the end
    ''' (CurRow -1), and 1293 in its before phase deletes the right-clicked row. Both set
    ''' BubbleEvent False, which for 1293 cancels the default handling of that menu.
    ''' </summary>
    Private Sub AddDelClsCopy_MatrixLine(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean)
        Dim mtxSetting As MatrixSetting
        Dim autoAddSwitchedOff As Boolean = False
        Try
            If pVal.ItemUID Is Nothing Then
                Exit Sub
            End If
            If pVal.ItemUID = "" Then
                Exit Sub
            End If
            If CurrentForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                If FormSetting.MatrixSetting.Exists(pVal.ItemUID) Then
                    mtxSetting = FormSetting.MatrixSetting.MatrixSettingItem(pVal.ItemUID)
                    If (mtxSetting.AutoAddNewLine) = True Then
                        autoAddSwitchedOff = True
                        mtxSetting.AutoAddNewLine = False
                    End If
                    mtxSetting.MenuAddNewLine = mtxSetting.MenuAddNewLine
                    If mtxSetting.AutoAddNewLine = False And mtxSetting.MenuAddNewLine = True Then
                        Select Case pVal.MenuUID
                            Case "1292"
                                If pVal.BeforeAction = False Then
                                    Matrix_AddNewLine(pVal.ItemUID, mtxSetting.AutoLineKeyCol, mtxSetting.TableName, -1, mtxSetting.TableKeyField, mtxSetting.TableVisOrder, mtxSetting.AffectsFormModeAddRow)
                                    BubbleEvent = False
                                End If
                            Case "1299"

                            Case "1294"

                            Case "1293"
                                If pVal.BeforeAction = True Then
                                    Matrix_DeleteLine(mtxSetting.TableName, mtxSetting.TableKeyField, pVal.ItemUID, mtxSetting.PrimaryLineCol, pVal.Row, mtxSetting.AffectsFormModeDelRow)
                                    BubbleEvent = False
                                End If
                        End Select
                    End If
                    If autoAddSwitchedOff Then
                        mtxSetting.AutoAddNewLine = True
                        autoAddSwitchedOff = False
                    End If
                    mtxSetting.MenuAddNewLine = mtxSetting.MenuAddNewLine
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 添加新行
    ''' </summary>
    ''' <param name="KeyCol"></param>
    ''' <param name="LineId"></param>
    ''' <param name="VisOrder"></param>
    ''' <remarks></remarks>
    Private Sub Matrix_AddNewLine(ByVal mtxUID As String, ByVal KeyCol As String, ByVal TableName As String, ByVal CurRow As Integer, Optional ByVal LineId As String = "LineId", Optional ByVal VisOrder As String = "VisOrder", Optional ByVal ChangeFormMode As Boolean = True)
        ' Raises et_MatrixAddNewLine before the insert, naming the matrix, the key column and the
        ' start row; a listener that sets the flag False stops the insert. The helper returns the
        ' new row, or -1 when nothing was added. Only a real row leads to the after event, which
        ' reuses the same event object with ItemRow set to that row. The menu, button and
        ' form-creation callers pass CurRow -1, while Matrix_AutoAddLine passes the validated row.
        Dim NewRows As Integer
        Dim mtx_BubbValue As Boolean = True
        Dim FAevent As B1FormEvent
        Try
            FAevent = CreateFormAddonEvent(B1AddonBase.EnumBaseEventType.et_MatrixAddNewLine)
            With FAevent
                .ItemUID = mtxUID
                .ItemCol = KeyCol
                .ItemRow = CurRow
            End With
            RaiseEvent frm_AddonEvent(FAevent, mtx_BubbValue) '触发事件
            If mtx_BubbValue = True Then
                NewRows = B1Assistant.Matrix.AutoAddNewLine(CurrentForm, mtxUID, KeyCol, TableName, CurRow, LineId, VisOrder, ChangeFormMode, Nothing)
                If NewRows <> -1 Then
                    FAevent.ItemRow = NewRows
                    FAevent.ActionSucess = True
                    FAevent.BeforeEvent = False
                    RaiseEvent frm_AddonEvent(FAevent, mtx_BubbValue) '触发事件
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same before and after pattern as Matrix_AddNewLine, here for deleting mtxRow
    ''' from the matrix and its DB data source through DeleteRowAndDbdsLine. The after event is
    ''' raised only when the helper returns -1, and then carries -1 as its row.
    ''' </summary>
    Private Sub Matrix_DeleteLine(ByVal dbdsUID As String, ByVal dbdsField As String, ByVal mtxUID As String, ByVal mtxField As String, ByVal mtxRow As Integer, Optional ByVal ChangeMode As Boolean = True)
        Dim mtx_BubbValue As Boolean = True
        Dim BackRow As Integer
        Dim FAevent As B1FormEvent
        Try
            FAevent = CreateFormAddonEvent(B1AddonBase.EnumBaseEventType.et_MatrixDeleteLine)
            With FAevent
                .ItemUID = mtxUID
                .ItemCol = mtxField
                .ItemRow = mtxRow
            End With
            RaiseEvent frm_AddonEvent(FAevent, mtx_BubbValue) '触发事件
            If mtx_BubbValue = True Then
                BackRow = B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, dbdsUID, dbdsField, mtxUID, mtxField, mtxRow, ChangeMode)
                If BackRow = -1 Then
                    FAevent.ItemRow = BackRow
                    FAevent.ActionSucess = True
                    FAevent.BeforeEvent = False
                    RaiseEvent frm_AddonEvent(FAevent, mtx_BubbValue) '触发事件
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 新增行
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Matrix_AutoAddLine(ByVal pVal As B1AddonBase.B1ItemEvent)
        ' Adds a line when a cell of the key column passes validation, for a matrix whose setting
        ' has AutoAddNewLine on and MenuAddNewLine off. Example: validating row 3 of
        ' AutoLineKeyCol calls Matrix_AddNewLine with CurRow 3 and the setting's table, key field,
        ' order field and form-mode flag.
        Dim mtxSetting As MatrixSetting
        Dim mtx As SAPbouiCOM.Item
        Try
            If pVal.BeforeAction Then

            Else
                If Me.FormSetting.MatrixSetting.Exists(pVal.ItemUID) Then
                    mtxSetting = Me.FormSetting.MatrixSetting.MatrixSettingItem(pVal.ItemUID)
                    mtx = CurrentForm.Items.Item(pVal.ItemUID)
                    If mtxSetting.AutoAddNewLine = True And mtxSetting.MenuAddNewLine = False Then
                        If mtx.Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                            If pVal.ColUID = mtxSetting.AutoLineKeyCol Then '当行模式添加时的处理
                                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_VALIDATE And pVal.ActionSuccess = True Then
                                    Matrix_AddNewLine(pVal.ItemUID, mtxSetting.AutoLineKeyCol, mtxSetting.TableName, pVal.Row, mtxSetting.TableKeyField, mtxSetting.TableVisOrder, mtxSetting.AffectsFormModeAddRow)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' 创建窗体时，自动新增行
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Matrix_AutoAddLine()
        ' For subclasses to call when a form is created. Every matrix setting with AutoAddNewLine
        ' gets a line appended with ChangeFormMode False, so the new form keeps its mode. Errors
        ' come back with a suffix naming this step.
        Dim mtxSetting As MatrixSetting
        Try
            For Each mtxSetting In FormSetting.MatrixSetting.MatrixSettingItems
                If mtxSetting.AutoAddNewLine = True Then '创建窗体时添加新行
                    Matrix_AddNewLine(mtxSetting.MtxUID, mtxSetting.AutoLineKeyCol, mtxSetting.TableName, -1, mtxSetting.TableKeyField, mtxSetting.TableVisOrder, False)
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message & " by auto add line.")
        End Try
    End Sub
    ''' <summary>
    ''' 添加、删除行按钮处理,只有按钮按下后才设置
    ''' </summary>
    ''' <param name="pVal"></param>
    ''' <remarks></remarks>
    Private Sub Matrix_ButtonAddDelLine(ByVal pVal As B1AddonBase.B1ItemEvent)
        ' Reacts after an item press. GetButtonMatrix finds the matrix setting tied to the button
        ' on the current pane level and is given btnType, which starts as bt_DelLine and is read
        ' afterwards to choose the action. Add appends a line at the end when
        ' AddLineAfterButtonPressed is set, and delete removes the selected row when
        ' DeleteLineAfterButtonPressed is set.
        Dim mtxSetting As MatrixSetting
        Dim btnType As MatrixSettings.ButtonType = MatrixSettings.ButtonType.bt_DelLine
        Try
            If pVal.BeforeAction Then

            Else
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                    If Me.FormSetting.MatrixSetting.RelationshipFormItem(pVal.ItemUID) Then
                        mtxSetting = Me.FormSetting.MatrixSetting.GetButtonMatrix(pVal.ItemUID, btnType, CurrentForm.PaneLevel) '获取该按钮相关的表格列
                        If (Not mtxSetting Is Nothing) Then
                            If btnType = MatrixSettings.ButtonType.bt_AddLine Then
                                If mtxSetting.AddLineAfterButtonPressed Then
                                    Matrix_AddNewLine(mtxSetting.MtxUID, CStr(mtxSetting.AutoLineKeyCol), mtxSetting.TableName, -1, CStr(mtxSetting.TableKeyField), CStr(mtxSetting.TableVisOrder), mtxSetting.AffectsFormModeAddRow)
                                End If
                            End If
                            If btnType = MatrixSettings.ButtonType.bt_DelLine Then
                                If mtxSetting.DeleteLineAfterButtonPressed Then
                                    B1Assistant.Matrix.DeleteSelectedRow(CurrentForm.UniqueID, mtxSetting.TableName, mtxSetting.TableKeyField, mtxSetting.MtxUID, mtxSetting.PrimaryLineCol)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "表单保存事件"

    ''' <summary>
    ''' Acts only for an add-on form in add mode that has a business object. A before
    ''' et_FormNextNumber event, sent through the add-on base, lets listeners cancel. Otherwise,
    ''' with AutoGetObjectNextNumber set, SetNextObjectKey fills the key on the form with Msg passed
    ''' on, and an after event reports success. Without that setting, an after event with
    ''' ActionSucess False and a message reports that numbering is off.
    ''' </summary>
    Private Sub GetFormNextNumber(ByVal Msg As Boolean)
        Dim NumberEvent As B1AddonBase.AddonEvent
        NumberEvent = CreateFormAddonEvent(B1AddonBase.EnumBaseEventType.et_FormNextNumber)
        Try
            If CurrentForm.BusinessObject.Type <> "" And CurrentForm.IsSystem = False Then   '不为系统窗体
                If CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then '添加模式下

                    Dim bubble As Boolean = True
                    With NumberEvent
                        B1Addon.b.SBOAddOn.RaiseAddonEvent(NumberEvent, bubble)
                        If bubble Then
                            If FormSetting.AutoGetObjectNextNumber Then
                                '为Document赋值
                                B1Assistant.Form.SetNextObjectKey(CurrentForm, CurrentForm.TypeEx, Msg, True)
                                .ActionSucess = True
                                bubble = False
                                B1Addon.b.SBOAddOn.RaiseAddonEvent(NumberEvent, bubble)
                            Else
                                .Message = "No get next object number by formsetting."
                                .ActionSucess = False
                                bubble = False
                                B1Addon.b.SBOAddOn.RaiseAddonEvent(NumberEvent, bubble)
                            End If
                        End If
                    End With
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' For each matrix setting in add or update mode, the steps run in this order: copy the matrix
    ''' values into the DB data source and reload the matrix, remove lines without values, then
    ''' refuse to save an empty matrix. Because the rows are counted after blank lines are removed,
    ''' a matrix holding only empty lines counts as empty when both flags are set. A VisualRowCount
    ''' of 0 sets BubbleEvent False and names the matrix UID on the status bar, and several matrices
    ''' may each report.
    ''' </summary>
    Private Sub BeforeSaveCheckMatrixData(ByRef BubbleEvent As Boolean)
        Dim mtxSetting As MatrixSetting
        Dim mtx As SAPbouiCOM.Matrix
        Try
            If (CurrentForm.IsSystem) = True Then Exit Sub '系统窗体不作验证
            If CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                For Each mtxSetting In FormSetting.MatrixSetting.MatrixSettingItems
                    If CurrentForm.Items.Item(mtxSetting.MtxUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                        If CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            mtx = CurrentForm.Items.Item(mtxSetting.MtxUID).Specific
                            '对符合条件的Matrix更新数据到DBDatasource,并重新加载数据到Matrix
                            If mtxSetting.UpdateDataTodbDataSource = True Then
                                B1Assistant.Matrix.UpdateDataTodbDataSource(CurrentForm.UniqueID, CStr(mtxSetting.MtxUID), CStr(mtxSetting.TableName), CStr(mtxSetting.PrimaryLineCol), mtxSetting.TableKeyField)
                                mtx.LoadFromDataSource()
                            End If

                            '对符合条件的matrix进行空行删除。
                            If mtxSetting.BeforeSaveDeleteNoValueLine = True Then
                                B1Assistant.Matrix.RemoveNoValueLines(CurrentForm, mtxSetting.MtxUID, mtxSetting.PrimaryLineCol, mtxSetting.AutoLineKeyCol, mtxSetting.TableName, mtxSetting.TableKeyField)
                            End If

                            '不允许空表格保存
                            If mtxSetting.NotAllowNoLineSave = True Then
                                If mtx.VisualRowCount < 1 Then
                                    BubbleEvent = False
                                    B1Addon.b.SBOAddOn.StatusBarMessage("%0表格内没有数据。".Replace("%0", mtxSetting.MtxUID), SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Called before a data add or update. For each setting with this flag, a DB data source
    ''' holding exactly one record whose key field is blank after trailing spaces are trimmed loses
    ''' that record, so an empty placeholder line is not saved. Example: Size 1 with key "   " is
    ''' removed, while Size 2 is left alone even if both keys are blank.
    ''' </summary>
    Private Sub BeforeSaveFixDbDataSourceData()
        Dim mtxSetting As MatrixSetting
        Dim dbds As SAPbouiCOM.DBDataSource
        Try
            If (CurrentForm.IsSystem) = True Then Exit Sub '系统窗体不作验证
            If CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                For Each mtxSetting In FormSetting.MatrixSetting.MatrixSettingItems
                    If (mtxSetting.BeforeSaveFixDbDataSourceData) Then
                        dbds = CurrentForm.DataSources.DBDataSources.Item(mtxSetting.TableName)
                        If dbds.Size = 1 Then
                            If dbds.GetValue(mtxSetting.TableKeyField, 0).TrimEnd() = "" Then
                                dbds.RemoveRecord(0)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region


#Region "表单状态更改 "
    ''' <summary>
    ''' Sets which items are enabled for the given mode. A before et_FormItemEditable event can
    ''' cancel everything, and then the form is neither frozen nor changed. Otherwise the form is
    ''' frozen, the mode's lists are applied and FormEditModeChange runs; in browse mode under READ
    ''' authorisation the form only switches to view mode and the hook is skipped. The read-only,
    ''' always-enable and always-disable lists are applied last, and the freeze is lifted on error
    ''' before the rethrow.
    ''' </summary>
    Private Sub FormItemEditableAndValue(ByVal frmEditMode As frmItemEditMode)

        Dim bubValue As Boolean = True

        Try
            Dim browseBy As String
            Dim StrStatus As String
            Dim _BrowseMode As BrowseModeSetting
            browseBy = CurrentForm.DataBrowser.BrowseBy

            Dim FAevent As B1FormEvent
            FAevent = CreateFormAddonEvent(B1AddonBase.EnumBaseEventType.et_FormItemEditable, frmEditMode)
            RaiseEvent frm_AddonEvent(FAevent, bubValue)

            If bubValue = True Then
                CurrentForm.Freeze(True)
                Select Case frmEditMode
                    Case frmItemEditMode.fe_AddMode
                        ' The browse key item is handled only when the form is selected, is an
                        ' add-on form and the key item does not hold focus. With automatic
                        ' numbering the number is fetched and the key item locked; otherwise the
                        ' user may type the key.
                        If browseBy <> "" And CurrentForm.Selected = True And CurrentForm.IsSystem = False Then  '关键字下的控制
                            If CurrentForm.ActiveItem <> browseBy Then
                                If FormSetting.AutoGetObjectNextNumber Then
                                    GetFormNextNumber(True)
                                    CurrentForm.Items.Item(browseBy).Enabled = False
                                Else
                                    CurrentForm.Items.Item(browseBy).Enabled = True
                                End If
                            End If
                        End If
                        '新建模式时
                        '创建时 可以修改的对象。
                        Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmNewModeEnable, True)
                        Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmNewModeDisable, False)
                        FormEditModeChange(frmEditMode)

                    Case frmItemEditMode.fe_BrowseMode
                        If FormSetting.Authorisation.FormAuthorisationType = BoAddonBiz_Authorisation.auAuthorisationType.READ Then
                            CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                        Else
                            If browseBy <> "" And CurrentForm.IsSystem = False Then
                                If CurrentForm.Selected = True Then
                                    ' When the key item holds focus, focus moves to item 1 first.
                                    ' The key item is then disabled whether the form is selected
                                    ' or not.
                                    If CurrentForm.ActiveItem = browseBy Then
                                        CurrentForm.ActiveItem = "1" '设置为第一个可选择焦点
                                    End If
                                    CurrentForm.Items.Item(browseBy).Enabled = False
                                Else
                                    CurrentForm.Items.Item(browseBy).Enabled = False
                                End If
                            End If

                            ' When a status item is configured, its data source value selects a
                            ' BrowseModeSetting from BrowseModeSettingList. No match (Nothing)
                            ' leaves the items as they are.
                            If Not (FormSetting.FormModeSetting.StatusItemUID = Nothing) Then
                                StrStatus = B1Assistant.Item.GetValueDs(CurrentForm, CStr(FormSetting.FormModeSetting.StatusItemUID))
                                _BrowseMode = FormSetting.FormModeSetting.BrowseModeSettingList.Contains(StrStatus)
                                If (_BrowseMode IsNot Nothing) Then
                                    Item.SetEnabled(CurrentForm, _BrowseMode.itmBrowseModeEnable, True)
                                    Item.SetEnabled(CurrentForm, _BrowseMode.itmBrowseModeDisable, False)
                                End If
                            End If

                            FormEditModeChange(frmEditMode)

                        End If
                    Case frmItemEditMode.fe_FindMode
                        If browseBy <> "" And CurrentForm.Selected = True And CurrentForm.IsSystem = False Then  '关键字下的控制
                            If CurrentForm.ActiveItem <> browseBy Then
                                CurrentForm.Items.Item(browseBy).Enabled = True
                            End If
                        End If
                        '查询模式时
                        Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmFindModeEnable, True)
                        Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmFindModeDisable, False)
                        FormEditModeChange(frmEditMode)
                End Select

                '设置单据在任何时候都不是可编辑的
                Item.SetEnabled(CurrentForm, FormSetting.Authorisation.ItemAuthorisation_ReadOnly, False)

                '设置单据在任何状态下都是可编辑的
                Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmAlwaysEnable, True)
                ' Example of the order: an item in both the read-only list and itmAlwaysEnable
                ' ends up enabled, because the always-enable list is applied later. An item in
                ' both itmAlwaysEnable and itmAlwaysDisable ends up disabled.
                Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmAlwaysDisable, False)

                CurrentForm.Freeze(False)
                FAevent.ActionSucess = True
                FAevent.BeforeEvent = False
                RaiseEvent frm_AddonEvent(FAevent, bubValue)
            End If

        Catch ex As Exception
            CurrentForm.Freeze(False)
            Throw ex
        End Try
    End Sub

    Private Sub ClickFolderChangeFormPaneLevel(ByVal pVal As B1AddonBase.B1ItemEvent)
        Try
            Dim _SBOItem As SAPbouiCOM.Item = CurrentForm.Items.Item(pVal.ItemUID)
            Dim vFolder As SAPbouiCOM.Folder
            If _SBOItem.Type = SAPbouiCOM.BoFormItemTypes.it_FOLDER Then
                vFolder = _SBOItem.Specific
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Switches the pane level under freeze and keeps focus on a usable item. An item is visible on
    ''' level L when FromPane &lt;= L &lt;= ToPane. If the focused item is not visible, focus moves
    ''' to the first check box, edit or extended edit item that is visible on L or whose ToPane
    ''' equals DefaultFormLevel. Example: with L = 2 and a focused item spanning panes 1 to 1, the
    ''' loop searches, and an edit item spanning 2 to 3 takes focus.
    ''' </summary>
    Protected Sub ChangeFormLevel(ByVal Level As Integer)
        Dim vItem As SAPbouiCOM.Item
        Try
            CurrentForm.Freeze(True)
            CurrentForm.PaneLevel = Level
            If (CurrentForm.ActiveItem <> "") Then
                vItem = CurrentForm.Items.Item(CurrentForm.ActiveItem)
                Dim Emp As Boolean = vItem.ToPane >= Level And vItem.FromPane <= Level
                If Not (Emp) Then
                    For i As Integer = 0 To CurrentForm.Items.Count - 1 '兼容处理

                        vItem = CurrentForm.Items.Item(i)
                        If ((vItem.ToPane >= Level And vItem.FromPane <= Level) _
                        Or vItem.ToPane = FormSetting.DefaultFormLevel) AndAlso _
                        (vItem.Type = SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX Or vItem.Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Or vItem.Type = SAPbouiCOM.BoFormItemTypes.it_EXTEDIT) Then
                            CurrentForm.ActiveItem = vItem.UniqueID
                            Exit For
                        End If
                    Next
                End If
            End If
            CurrentForm.Freeze(False)
        Catch ex As Exception
            CurrentForm.Freeze(False)
            Throw ex
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Creation adds a new, empty set with the form's UniqueID to both collections. Removal checks
    ''' the backing fields first, so closing a form never creates a collection just to remove from
    ''' it. Nothing happens when CurrentForm is Nothing.
    ''' </summary>
    Private Sub MangerFormVariable(ByVal fvConfig As enFormConfigVarialbe)
        Try
            If CurrentForm Is Nothing Then
                Exit Sub
            End If
            Select Case fvConfig
                Case enFormConfigVarialbe.fc_Create
                    Dim FormUserVars As New B1FormVariables(CurrentForm.UniqueID)
                    FormUserVariables.Add(FormUserVars)
                    Dim FormVars As New B1FormVariables(CurrentForm.UniqueID)
                    FormSysVariables.Add(FormVars)
                Case enFormConfigVarialbe.fc_Remove
                    If Not _FormUserVariables Is Nothing Then
                        FormUserVariables.Remove(CurrentForm.UniqueID)
                    End If
                    If Not _FormSystemVariables Is Nothing Then
                        FormSysVariables.Remove(CurrentForm.UniqueID)
                    End If
                    GC.Collect()
                Case enFormConfigVarialbe.fc_Active

            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#Region "打印功能"

    ''' <summary>
    ''' 调用打印方法:需要填写打印服务
    ''' </summary>
    ''' <param name="oform"></param>
    ''' <remarks></remarks>
    Public Sub CallPrinter(ByVal oform As SAPbouiCOM.Form)
        ' Packs the form UID and the current browse key value into a B1PrintInfo and sends it as
        ' the parameter of a before et_CallPrintServer event through the add-on base. The literal
        ' True is passed for the ByRef flag, so a listener's veto is not seen here. FormBrowseKey
        ' reads CurrentForm rather than oform, so both should name the same form.
        Dim printInfo As New B1Printer.B1PrintInfo()
        Dim FAevent As B1AddonBase.AddonEvent
        Try
            printInfo.FormUID = oform.UniqueID
            printInfo.FormBrowseBy = FormBrowseKey
            FAevent = New B1AddonBase.AddonEvent(B1AddonBase.EnumBaseEventType.et_CallPrintServer)
            FAevent.BeforeEvent = True
            FAevent.FormUID = oform.UniqueID
            FAevent.Parameter = printInfo
            B1Addon.b.SBOAddOn.RaiseAddonEvent(FAevent, True)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region


#Region "树事件 "
    Dim _B1TreeList As List(Of B1Tree)
    ''' <summary>
    ''' Implements the IB1Tree event, so this form can itself be used as a tree source; events of
    ''' every tree added through AddB1TreeItem are forwarded through it.
    ''' </summary>
    Private Event frm_TreeEvent(ByVal pVal As IB1TreeEvent, ByRef BubbleEvent As Boolean) Implements IB1Tree.B1TreeEvent
    Protected ReadOnly Property B1TreeList As List(Of B1Tree)
        Get
            If _B1TreeList Is Nothing Then _B1TreeList = New List(Of B1Tree)
            Return _B1TreeList
        End Get
    End Property
    ''' <summary>
    ''' Subscribes to the tree's event before storing the tree. Nothing in this class removes a tree
    ''' from the list or unsubscribes it.
    ''' </summary>
    Protected Sub AddB1TreeItem(ByVal TreeItem As IB1Tree)
        AddHandler TreeItem.B1TreeEvent, AddressOf Trees_B1TreeEvents
        B1TreeList.Add(TreeItem)
    End Sub
    Private Sub Trees_B1TreeEvents(ByVal pVal As IB1TreeEvent, ByRef BubbleEvent As Boolean)
        RaiseEvent frm_TreeEvent(pVal, BubbleEvent)
    End Sub

#End Region

#Region "列表事件"
    Dim _B1FormListServerList As List(Of B1FormListServer)

    ''' <summary>
    ''' Created on first use. AddB1FormListServerItem only stores the server and wires no events.
    ''' </summary>
    Protected ReadOnly Property B1FormListServerList As List(Of B1FormListServer)
        Get
            If (_B1FormListServerList Is Nothing) Then
                _B1FormListServerList = New List(Of B1FormListServer)()
            End If
            Return _B1FormListServerList
        End Get
    End Property
    Protected Sub AddB1FormListServerItem(ByVal ListServer As B1FormListServer)
        B1FormListServerList.Add(ListServer)
    End Sub
#End Region

#Region "方法函数"


    ''' <summary>
    ''' 创建窗体初始化参数,并赋值当前窗体类型和窗体类型
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CreateFormInitPar() As B1FormInitializePar
        ' Builds initialize parameters that name CurrentForm as the father, so CurrentForm must be
        ' set. LoadFormToB1 stores FatherFormUID from such a parameter in the new form's system
        ' variables, where FatherForm finds it.
        CreateFormInitPar = New B1FormInitializePar
        CreateFormInitPar.FatherFormUID = CurrentForm.UniqueID
    End Function

    Protected Sub CreateFormList(ByVal lstSetting As B1FormList.B1FormListSetting)
        B1Addon.b.CreateFormList(lstSetting)
    End Sub
    ''' <summary>
    ''' Every event built here starts as a before event with ActionSucess False, and callers flip
    ''' both for the after phase. With ActiveFormType True, the type and UID come from the active
    ''' form, or stay empty when there is none or reading it fails. Otherwise they are this class's
    ''' form type and CurrentForm's UID, empty when no form is current.
    ''' </summary>
    Private Function CreateFormAddonEvent(ByVal oEvent As B1AddonBase.EnumBaseEventType, Optional ByVal ActiveFormType As Boolean = False) As B1FormEvent
        Dim pevent As B1FormEvent = New B1FormEvent()

        With pevent
            '当前窗体事件类型
            If ActiveFormType = True Then
                .FormType = ""
                .FormUID = ""
                Try
                    If Not SBOApp.Forms.ActiveForm Is Nothing Then
                        .FormType = SBOApp.Forms.ActiveForm.TypeEx
                        .FormUID = SBOApp.Forms.ActiveForm.UniqueID
                    End If
                Catch ex As Exception
                End Try
            Else
                '如果传入空值在一些事件处理中容易造成在获取错误的窗体
                .FormType = FormType
                If Not CurrentForm Is Nothing Then
                    .FormUID = CurrentForm.UniqueID
                Else
                    .FormUID = ""
                End If
            End If

            '前置事件
            .BeforeEvent = True
            .ActionSucess = False
            .BaseEventType = oEvent
        End With
        Return pevent
    End Function

    ''' <summary>
    ''' Overload for editability events: the edit mode goes to the B1FormEvent constructor, and the
    ''' form type is always this class's own.
    ''' </summary>
    Private Function CreateFormAddonEvent(ByVal oEvent As B1AddonBase.EnumBaseEventType, ByVal fmItemEditMode As frmItemEditMode) As B1AddonBase.AddonEvent
        Dim pevent As B1FormEvent
        pevent = New B1FormEvent(fmItemEditMode)

        With pevent
            '当前窗体事件类型
            .FormType = FormType
            If Not CurrentForm Is Nothing Then
                .FormUID = CurrentForm.UniqueID
            Else
                .FormUID = ""
            End If
            '前置事件
            .BeforeEvent = True
            .ActionSucess = False
            .BaseEventType = oEvent
        End With
        Return pevent
    End Function

    '''显示类型枚举
    '成员
    '说明
    '当前窗体
    '显示界面为普通窗体。
    '模式窗体
    '显示界面为模式窗体。
    '非模式窗体
    '显示界面为非模式窗体。

    ''' <summary>
    ''' 显示窗体
    ''' </summary>
    ''' <param name="CallFormType">调用的窗体</param>
    ''' <param name="FatherFormUID">调用该窗体的父窗体，目前用来处理调用菜单时没有Mode的问题</param>
    ''' <remarks></remarks>
    Protected Sub ShowForm(ByVal CallFormType As String, ByVal FatherFormUID As String)
        ' Marks the call as coming from a form item, records the given UID as father and always
        ' shows a common window.
        Dim InitPar As New B1FormInitializePar
        InitPar.FatherFormUID = FatherFormUID
        InitPar.CallType = B1FormCallType.ct_FormItemCall
        SBOAddonBase.ShowForm(CallFormType, InitPar, B1AddonBase.enumShowFormType.st_CommonWindows)
    End Sub

    ''' <summary>
    ''' 显示窗体
    ''' </summary>
    ''' <param name="CallFormType">调用的窗体类型</param>
    ''' <param name="ShowType">显示样式</param>
    ''' <remarks></remarks>
    Protected Sub ShowForm(ByVal CallFormType As String, ByVal ShowType As B1AddonBase.enumShowFormType)
        ' Passes Nothing for the initialize parameters, with the given display style.
        SBOAddonBase.ShowForm(CallFormType, Nothing, ShowType)
    End Sub

    ''' <summary>
    ''' 显示窗体
    ''' </summary>
    ''' <param name="CallFormType">调用的窗体类型</param>
    ''' <param name="InitPar">默认窗体初始化参数</param>
    ''' <param name="ShowType">显示样式，默认普通窗体</param>
    ''' <remarks></remarks>
    Protected Sub ShowForm(ByVal CallFormType As String, ByVal InitPar As B1FormInitializePar, Optional ByVal ShowType As B1AddonBase.enumShowFormType = B1AddonBase.enumShowFormType.st_CommonWindows)
        '显示窗体
        SBOAddonBase.ShowForm(CallFormType, InitPar, ShowType)
    End Sub

    ''' <summary>
    ''' 显示窗体
    ''' </summary>
    ''' <param name="CallFormType">调用的窗体类型</param>
    ''' <remarks></remarks>
    Protected Sub ShowForm(ByVal CallFormType As String)
        SBOAddonBase.ShowForm(CallFormType, Nothing, B1AddonBase.enumShowFormType.st_CommonWindows)
    End Sub

    ''' <summary>
    ''' These Protected Friend raisers let subclasses and other code in the same assembly fire this
    ''' form's events directly. No form-type filtering or built-in handling takes place.
    ''' </summary>
    Protected Friend Sub Raise_frm_ItemEvent(ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean)
        RaiseEvent frm_ItemEvent(pVal, BubbleEvent)
    End Sub

    Protected Friend Sub Raise_frm_MenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean)
        RaiseEvent frm_MenuEvent(pVal, BubbleEvent)
    End Sub

    Protected Friend Sub Raise_frm_ChooseFormListEvent(ByVal pVal As B1AddonBase.B1ChooseFormList, ByRef BubbleEvent As Boolean)
        RaiseEvent frm_ChooseFormListEvent(pVal, BubbleEvent)
    End Sub


    ''' <summary>
    ''' Goes through the shared add-on base rather than this form's frm_AddonEvent, so the event
    ''' reaches that object's listeners. LoadFormToB1 uses it for the before and after form-load
    ''' pair.
    ''' </summary>
    Private Sub Raise_AddonBaseEvent(ByVal pVal As B1AddonBase.AddonEvent, ByRef BubbleEvent As Boolean)
        Me.B1Addon.SBOAddOn.RaiseAddonEvent(pVal, BubbleEvent)
    End Sub

    Private Sub B1Form_me_ChooseFormListEvent(ByVal pVal As B1AddonBase.B1ChooseFormList, ByRef BubbleEvent As Boolean) Handles Me.me_ChooseFormListEvent

    End Sub

    ''' <summary>
    ''' Any application event clears the cached form XML document held in FormSetting.
    ''' </summary>
    Private Sub SBOApp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOApp.AppEvent
        FormSetting.FormXmlDocument = Nothing
    End Sub
#End Region


End Class
