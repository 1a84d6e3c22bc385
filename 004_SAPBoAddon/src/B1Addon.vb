' Keeps a single, lazily created instance that connects the add-on to the running SAP Business One
' client. It exposes the resulting application, company, form list and database connection to the
' rest of the program. Connected must run first. It initializes the shared B1Connections instance,
' builds the AddonBase from its application and company, loads the business consoles and opens a
' B1DbConnection. Most other members forward to that AddonBase, so they depend on a successful
' Connected call. When the base reports that the add-on is running, the event handler posts status
' messages.
Option Explicit On 
Option Strict On


Imports System

Imports SAPbouiCOM

Imports SAPBoAddon.B1AddonBase
Imports SAPBoAddon.B1Objects

Public Class B1Addon
    ''' <summary>
    ''' Holds the one instance. It is created on the first access through b and is never replaced
    ''' afterwards.
    ''' </summary>
    Private Shared _B1Addon As B1Addon

    ''' <summary>
    ''' Declared WithEvents so that the AddonEvent handler below starts receiving events as soon as
    ''' Connected assigns this field.
    ''' </summary>
    Private WithEvents _SBOAddonBase As AddonBase
    Private DbCon As B1DbConnection

    Public AuthStrNO As String = "未授权版本"
    Public AuthStrYES As String = "已授权版本"
    Private _AddonFactory As FactoryB1Objects
    Private Const CompanySign As String = "SYTATRA"

#Region " Constructor "
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the instance on the first call and returns the same field on every later call.
    ''' </summary>
    Private Shared Function CreateInstance() As B1Addon
        If _B1Addon Is Nothing Then
            _B1Addon = New B1Addon()
            Return _B1Addon
        Else
            Return _B1Addon
        End If
    End Function

    Public Shared ReadOnly Property b() As B1Addon
        Get
            Return CreateInstance()
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Hands the executing assembly to B1BusinessConsole. A failure here is shown on the status bar
    ''' instead of aborting Connected, which already set SBOAddOn before calling this.
    ''' </summary>
    Private Sub LoadB1Consoles()
        Try
            Dim _AddonA As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            B1BusinessConsole.CreateInInstance(_AddonA)
        Catch ex As Exception
            SBOAddOn.StatusBarMessage(ex.Message, BoStatusBarMessageType.smt_Error, BoMessageTime.bmt_Short)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Init's code, where 0 means success. A missing application sets -10 and throws. Any
    ''' other non-zero code throws with the company's last error text appended, so code 5 produces
    ''' "5-" followed by the description. Every exception is rethrown to the caller.
    ''' </summary>
    Public Function Connected(ByVal connStr As String, ByVal addOnIdStr As String, ByVal cnxType As B1Connections.ConnectionType) As Integer

        Dim retCode As Integer
        Dim Conn As B1Connections
        Try
            Conn = B1Connections.CreateInstance
            retCode = Conn.Init(connStr, addOnIdStr, cnxType)
            If Conn.SBOApp Is Nothing Then
                retCode = -10
                Throw New Exception("B1 application was not connected.")
            End If
            If retCode <> 0 Then Throw New Exception(CStr(retCode) & "-" & Conn.SBOCompany.GetLastErrorDescription)
            Me._SBOAddonBase = DirectCast(AddonBase.GetInstance(Conn.SBOApp, Conn.SBOCompany), AddonBase)
            Call LoadB1Consoles()
        Catch EX1 As Exception
            Throw EX1
        End Try

        ' Reached only after the connection succeeded. A database connection failure is only
        ' reported, and Connected still returns retCode.
        Try
            DbCon = New B1DbConnection
        Catch ex2 As Exception
            SBOAddOn.StatusBarMessage(ex2.Message, BoStatusBarMessageType.smt_Error, BoMessageTime.bmt_Short)
        End Try
        Return retCode
    End Function

    Public ReadOnly Property addOnIdentifierString() As String
        Get
            ' Maps a null identifier to an empty string, so RegInfo can call ToUpper without a
            ' null check.
            If String.IsNullOrEmpty(B1Connections.CreateInstance.addOnIdentifierStr) Then
                Return ""
            Else
                Return B1Connections.CreateInstance.addOnIdentifierStr
            End If
        End Get
    End Property

    ''' <summary>
    ''' The folder properties below are built from the executable's startup folder. All of them
    ''' except FolderIcon end with a backslash, ready for a file name to be appended.
    ''' </summary>
    Public ReadOnly Property FolderIcon() As String
        Get
            Return System.Windows.Forms.Application.StartupPath & "\ICON"
        End Get
    End Property

    Public ReadOnly Property FolderWork() As String
        Get
            Return System.Windows.Forms.Application.StartupPath & "\"
        End Get
    End Property


    Public ReadOnly Property FolderForm() As String
        Get
            Return System.Windows.Forms.Application.StartupPath & "\Form\"
        End Get
    End Property

    Public ReadOnly Property LanguagePackageForm() As String
        Get
            Return System.Windows.Forms.Application.StartupPath & "\LanguagePackage\"
        End Get
    End Property

    Public ReadOnly Property FolderResource() As String
        Get
            Return System.Windows.Forms.Application.StartupPath & "\Resource\"
        End Get
    End Property


    ''' <summary>
    ''' Upper-cases the identifier before comparing it, so the match ignores case. "sytatra" gives
    ''' False, while an empty or any other identifier gives True.
    ''' </summary>
    Public ReadOnly Property RegInfo() As Boolean
        Get
            If addOnIdentifierString.ToUpper = CompanySign Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


    Public ReadOnly Property SBOAddOn() As AddonBase
        Get
            Return _SBOAddonBase
        End Get
    End Property

    Public ReadOnly Property SBOApp() As SAPbouiCOM.Application
        Get
            Return _SBOAddonBase.SBOApp
        End Get
    End Property

    Public ReadOnly Property SBOCompany() As SAPbobsCOM.Company
        Get
            Return _SBOAddonBase.SBOCompany
        End Get
    End Property


    Public ReadOnly Property B1FormList() As SAPBoAddon.B1FormList.B1FormList
        Get
            Return _SBOAddonBase.B1Formlist
        End Get
    End Property

    Public ReadOnly Property SBOConnection() As B1DbConnection
        Get
            Return DbCon
        End Get
    End Property

    Public Sub CloseAddon()
        ' Ends the whole process with the current exit code; control never returns to the caller.
        Environment.Exit(Environment.ExitCode)
    End Sub

    Private Sub _SBOAddon_AddonEvent(ByVal pVal As SAPBoAddon.B1AddonBase.AddonEvent, ByRef BubbleEvent As Boolean) Handles _SBOAddonBase.AddonEvent
        ' Acts only on after-events. Before-events return at once and leave BubbleEvent unchanged.
        If pVal.BeforeEvent Then Exit Sub
        If (pVal.ActionSucess AndAlso pVal.BaseEventType = EnumBaseEventType.et_AddonIsRuning) Then
            _SBOAddonBase.StatusBarMessage(String.Format(My.Application.Info.Title & " is runing."), BoStatusBarMessageType.smt_Success, BoMessageTime.bmt_Short)
            If RegInfo = False Then
                _SBOAddonBase.StatusBarMessage("警告：您正在使用的是没有授权的AddOn！", BoStatusBarMessageType.smt_Error, BoMessageTime.bmt_Long)
                _SBOAddonBase.Messagebox("警告：" & vbLf & vbCr & "   您正在使用的是没有授权的AddOn！", 1, "OK", "", "")
            End If
        End If
    End Sub

    Public Sub CreateFormList(ByVal lstSetting As SAPBoAddon.B1FormList.B1FormListSetting)
        Me.B1FormList.Form_CreateListForm(lstSetting)
    End Sub

    ''' <summary>
    ''' Wraps the father form's UID in a fresh initialization parameter and always opens the form as
    ''' a common window.
    ''' </summary>
    Public Overloads Sub ShowForm(ByVal CallFormType As String, ByVal FatherFormUID As String)
        Dim InitPar As New B1FormInitializePar
        InitPar.FatherFormUID = FatherFormUID
        SBOAddOn.ShowForm(CallFormType, InitPar, enumShowFormType.st_CommonWindows)
    End Sub

    Public Overloads Sub ShowForm(ByVal CallFormType As String, ByVal ShowType As enumShowFormType)
        SBOAddOn.ShowForm(CallFormType, Nothing, ShowType)
    End Sub

    Public Overloads Sub ShowForm(ByVal CallFormType As String, ByVal InitPar As B1FormInitializePar, Optional ByVal ShowType As enumShowFormType = enumShowFormType.st_CommonWindows)
        SBOAddOn.ShowForm(CallFormType, InitPar, ShowType)
    End Sub
    Public Overloads Sub ShowForm(ByVal CallFormType As String)
        SBOAddOn.ShowForm(CallFormType, Nothing, enumShowFormType.st_CommonWindows)
    End Sub

    Public Function CreateB1Objects(ByVal ObjTypes As EnumObjectTypes) As Object
        Return SBOAddOn.CreateB1Objects(ObjTypes)
    End Function

    Public Function CreateB1Recordset() As IRecordset
        ' Converts the generic object with CType, which throws if the created object does not
        ' implement IRecordset.
        Return CType(SBOAddOn.CreateB1Objects(EnumObjectTypes.ot_Recordset), IRecordset)
    End Function
End Class
