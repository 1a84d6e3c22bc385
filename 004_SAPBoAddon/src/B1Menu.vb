' Base class for add-on menu handlers. Its constructor takes the application, add-on and company
' objects from B1Addon.b and lets the subclass fill Menus through AddMenuItems.
' Menus.AddMenuToB1byAuth then puts the entries into the client, once after the add-on reports it
' is running and again whenever the client language changes. Incoming menu events are split: UIDs
' held in Menus are raised as myMenuEvent, and all others pass through as B1MenuEvent. B1MenuItem
' describes one entry and creates it under its parent menu, reusing an entry that already exists.
Imports SAPbouiCOM
Imports SAPBoAddon.B1AddonBase

''' <summary>
''' 菜单事件
''' 请在AddonMenus中按照一定格式制定菜单树
''' </summary>
''' <remarks></remarks>
Public MustInherit Class B1Menu : Implements IB1MenuEvent

    ''' <summary>
    ''' 添加菜单 按样例开始菜单节点
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub AddMenuItems()

    ''' <summary>
    ''' 继承父类可使用该变量
    ''' </summary>
    ''' <remarks></remarks>
    Protected WithEvents SBOApp As SAPbouiCOM.Application

    ''' <summary>
    ''' 继承父类可使用
    ''' </summary>
    ''' <remarks></remarks>
    Protected WithEvents SBOAddon As AddonBase
    ''' <summary>
    ''' 继承父类可使用
    ''' </summary>
    ''' <remarks></remarks>
    Protected SBOCompany As SAPbobsCOM.Company

    ''' <summary>
    ''' The field initializer runs before the base constructor body, so the collection already
    ''' exists when AddMenuItems is called.
    ''' </summary>
    Private _Menus As B1MenuItems = New B1MenuItems()
    ''' <summary>
    ''' Raised for menu UIDs not held in Menus. BubbleEvent stays by reference, so a subscriber can
    ''' stop the client's default handling.
    ''' </summary>
    Public Event B1MenuEvent(pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean) Implements IB1MenuEvent.B1MenuEvent

    ''' <summary>
    ''' 重载事件处理函数
    ''' </summary>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Public Event myMenuEvent(pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean)

    ''' <summary>
    ''' AddMenuItems runs inside this constructor, before any field initializer or constructor body
    ''' of the derived class, so an override must not rely on derived instance state.
    ''' </summary>
    Public Sub New()

        ' All three come from B1Addon.b, which must be populated before any subclass is
        ' constructed. SBOApp and SBOAddon are WithEvents, so these assignments also hook up the
        ' handlers below.
        SBOApp = B1Addon.b.SBOApp
        SBOAddon = B1Addon.b.SBOAddOn
        SBOCompany = B1Addon.b.SBOCompany
        AddMenuItems()
    End Sub
    ''' <summary>
    ''' 继承父类可使用
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property ActiveForm As SAPbouiCOM.Form
        Get
            ' This is whatever form the client has active at call time, not necessarily one this
            ' class opened.
            Return SBOApp.Forms.ActiveForm
        End Get
    End Property
    Private Sub SBOAddon_AddonEvent(pVal As B1AddonBase.AddonEvent, ByRef BubbleEvent As Boolean) Handles SBOAddon.AddonEvent
        Try
            ' Before-events fall through with no action; only the after-event is handled.
            If pVal.BeforeEvent = True Then
            Else
                If pVal.BaseEventType = EnumBaseEventType.et_AddonIsRuning Then


                    Dim sd As DateTime = System.DateTime.Now
                    Console.WriteLine(" 开始计时 AddMenuToB1byAuth事件 " & sd.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ***************************************************************")

                    ' The client menus are registered here, after the add-on reports it is
                    ' running.
                    Menus.AddMenuToB1byAuth()
                    ' DateDiff with DateInterval.Second works at whole-second resolution, so the
                    ' millisecond timestamps on the two log lines are the finer measure.
                    Dim TT As Integer = DateDiff(DateInterval.Second, sd, System.DateTime.Now)
                    Console.WriteLine(" 结束计时 AddMenuToB1byAuth事件 " & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & TT.ToString & " ***************************************************************")
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Sub SBOAddon_B1MenuEvent(pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOAddon.B1MenuEvent
        Try
            ' Menus.Exists decides the routing: entries in this class's collection go to
            ' myMenuEvent, and anything else is passed on unchanged with the same BubbleEvent.
            If Menus.Exists(pVal.MenuUID) Then
                RaiseEvent myMenuEvent(pVal, BubbleEvent)
            Else
                RaiseEvent B1MenuEvent(pVal, BubbleEvent)
            End If


        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 继承父类可使用
    ''' </summary>
    ''' <param name="CallFormType"></param>
    ''' <remarks></remarks>
    Protected Sub ShowForm(CallFormType As String)
        ' Every ShowForm overload ends in SBOAddon.ShowForm. This one passes Nothing as init
        ' parameters and uses st_CommonWindows as the window type.
        SBOAddon.ShowForm(CallFormType, Nothing, enumShowFormType.st_CommonWindows)
    End Sub
    Protected Sub ShowForm(CallFormType As String, FatherFormUID As String)
        ' Only FatherFormUID is set; the other members keep the defaults of a new
        ' B1FormInitializePar.
        Dim initForm As B1FormInitializePar = New B1FormInitializePar()
        initForm.FatherFormUID = FatherFormUID
        SBOAddon.ShowForm(CallFormType, initForm, enumShowFormType.st_CommonWindows)
    End Sub
    ''' <summary>
    ''' 继承父类可使用
    ''' </summary>
    ''' <param name="CallFormType"></param>
    ''' <remarks></remarks>
    Protected Sub ShowForm(CallFormType As String, ShowType As enumShowFormType)
        SBOAddon.ShowForm(CallFormType, Nothing, ShowType)
    End Sub
    Protected Sub ShowForm(CallFormType As String, InitPar As B1FormInitializePar, Optional ShowType As enumShowFormType = enumShowFormType.st_CommonWindows)
        SBOAddon.ShowForm(CallFormType, InitPar, ShowType)
    End Sub

    Private Sub SBOApp_AppEvent(EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOApp.AppEvent

        ' Re-runs the same registration as at start-up when the client language changes; other
        ' application events are ignored here.
        If EventType = BoAppEventTypes.aet_LanguageChanged Then
            Menus.AddMenuToB1byAuth()
        End If
    End Sub

    Public Property Menus As B1MenuItems
        Get
            Return _Menus
        End Get
        Set(value As B1MenuItems)
            _Menus = value
        End Set
    End Property


End Class
''' <summary>
''' Describes one menu entry (UID, caption, type, parent UID, position, icon path) and creates it in
''' the client on demand.
''' </summary>
Public Class B1MenuItem

    Sub New(MenuUID As String, MenuString As String, MenuType As SAPbouiCOM.BoMenuType, FatherUID As String, Optional Position As Integer = -1, Optional ImageFile As String = "")
        MyBase.New()
        _FatherUID = FatherUID
        _MenuUID = MenuUID
        _MenuString = MenuString
        _MenuType = MenuType
        ' A value of -1 means no explicit position, and AddMenuToB1 then leaves the creation
        ' parameter's position untouched.
        _Position = Position
        _ImangeFile = ImageFile
    End Sub
    Sub New()
    End Sub
    Private _FormType As String

    Public Property FormType() As String
        Get
            Return _FormType
        End Get
        Set(value As String)
            _FormType = value
        End Set
    End Property
    Property ImangeFile As String
    Public Property FatherUID As String
    Public Property MenuUID As String
    Public Property MenuString As String
    Public Property MenuType As SAPbouiCOM.BoMenuType
    Public Property Position As Integer
    Private _Sytem As Boolean = False
    Public Function AddMenuToB1(SBOApp As SAPbouiCOM.Application) As SAPbouiCOM.MenuItem
        Try
            Dim objMenuCrPar As SAPbouiCOM.MenuCreationParams
            objMenuCrPar = SBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)

            ' Nothing is created and Nothing is returned when the parent menu is not yet in the
            ' client, so parents must be added before their children.
            If SBOApp.Menus.Exists(Me.FatherUID) Then
                Dim FatherMenu As SAPbouiCOM.MenuItem = SBOApp.Menus.Item(Me.FatherUID)
                Dim sm As SAPbouiCOM.Menus = FatherMenu.SubMenus


                objMenuCrPar.UniqueID = Me.MenuUID
                objMenuCrPar.String = Me.MenuString
                ' The icon is set only when the path names an existing file; an empty or wrong
                ' path gives an entry without an image.
                If System.IO.File.Exists(ImangeFile) Then
                    objMenuCrPar.Image = ImangeFile
                End If
                If Not Position = -1 Then
                    objMenuCrPar.Position = Position
                End If
                ' Only the three listed types are copied; any other value keeps the creation
                ' parameter's default type.
                Select Case MenuType
                    Case SAPbouiCOM.BoMenuType.mt_POPUP
                        objMenuCrPar.Type = SAPbouiCOM.BoMenuType.mt_POPUP
                    Case SAPbouiCOM.BoMenuType.mt_STRING
                        objMenuCrPar.Type = SAPbouiCOM.BoMenuType.mt_STRING
                    Case SAPbouiCOM.BoMenuType.mt_SEPERATOR
                        objMenuCrPar.Type = SAPbouiCOM.BoMenuType.mt_SEPERATOR
                End Select

                ' An existing UID is returned as is, so repeated registrations such as the one on
                ' a language change add no duplicates, but the existing caption is not refreshed.
                If SBOApp.Menus.Exists(Me.MenuUID) Then Return SBOApp.Menus.Item(Me.MenuUID)

                Return sm.AddEx(objMenuCrPar)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
