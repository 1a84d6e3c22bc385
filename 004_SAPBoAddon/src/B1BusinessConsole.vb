' Base for an add-on's business entry classes: a shared loader instantiates each direct subclass
' found in an assembly and keeps them in a list read by count and index. Each constructor runs the
' environment check and, only when it passes, the registrations, then marks the console as
' working. Company change, server termination and shutdown events close the add-on.
Imports System
Imports System.Reflection
Imports SAPBoAddon.B1AddonBase
Imports SAPbouiCOM

Public MustInherit Class B1BusinessConsole

    ''打开窗口列表'
    Private Shared _List As New List(Of B1BusinessConsole)
    ''' <summary>
    ''' WithEvents lets SboAddon_B1AppEvent handle this object's B1AppEvent.
    ''' </summary>
    Protected WithEvents SboAddon As B1AddonBase.AddonBase
    Private _Working As Boolean = False
    Private _WorkingDescription As String
#Region "抽象方法"
    ''注册其他'
    Protected MustOverride Sub RegisterOthers()
    ''注册窗口'
    Protected MustOverride Sub RegisterForms()
    ''注册菜单'
    Protected MustOverride Sub RegisterMenus()
    ''检查环境'
    Public MustOverride Function CheckEnvironment() As Boolean
#End Region

#Region "属性"

    Public ReadOnly Property Working As Boolean
        Get
            Return _Working
        End Get
    End Property
#End Region

#Region "构造函数和事件"

    ''' <summary>
    ''' This runs in the base constructor, so the overrides execute before any derived constructor
    ''' body. When CheckEnvironment returns False, nothing is registered and Working stays False.
    ''' </summary>
    Public Sub New()
        SboAddon = B1Addon.b.SBOAddOn
        If CheckEnvironment() Then
            RegisterForms()
            RegisterMenus()
            RegisterOthers()
            _Working = True
        End If
    End Sub

    Private Sub SboAddon_B1AppEvent(ByVal EventType As B1AddonBase.B1AppEventTypes) Handles SboAddon.B1AppEvent
        Select Case EventType.EventType
            ' Language changes hit an empty case and are ignored.
            Case BoAppEventTypes.aet_LanguageChanged
            Case BoAppEventTypes.aet_CompanyChanged
                B1Addon.b.CloseAddon()
            Case BoAppEventTypes.aet_ServerTerminition
                B1Addon.b.CloseAddon()
            Case BoAppEventTypes.aet_ShutDown
                B1Addon.b.CloseAddon()
        End Select
    End Sub

#End Region

#Region "属性访问器"

    Public ReadOnly Property WorkingDescription As String
        Get
            Return _WorkingDescription
        End Get
    End Property

#End Region

#Region "实例化"

    ''' <summary>
    ''' Each type whose direct base is this class is created and added to the shared list, but only
    ''' the last one created is returned, or Nothing when none match. Any error is rethrown as a new
    ''' exception that names the assembly and appends the inner message.
    ''' </summary>
    Public Shared Function CreateInInstance(asm As System.Reflection.Assembly) As B1BusinessConsole
        Dim ipt As B1BusinessConsole = Nothing
        Dim typBase As Type = GetType(B1BusinessConsole)

        Try
            Dim types As System.Type()
            Try
                types = asm.GetTypes()
            Catch ex As Exception
                Throw New Exception("引用的文件缺失。")
            End Try
            If Not types Is Nothing Then
                For Each typ As Type In types
                    If typ.BaseType Is typBase Then
                        ipt = CType(asm.CreateInstance(typ.FullName), B1BusinessConsole)
                        _List.Add(ipt)
                    End If
                Next
                Return ipt
            Else
                Throw New Exception("未能获取对象集。")
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("未找到{0}的入口类，", asm.FullName) & ex.Message)
        End Try
    End Function

    Public Shared ReadOnly Property B1ConsoleCount As Integer
        Get
            Return _List.Count
        End Get
    End Property

    Public Shared ReadOnly Property B1ConsoleItem(ByVal i As Integer) As B1BusinessConsole
        Get
            Return _List.Item(i)
        End Get
    End Property

#End Region

#Region "通用方法"

    ''' <summary>
    ''' Returns True when OUTB holds at least one row with this table name. Quotes are doubled, so
    ''' A'B is queried as 'A''B'.
    ''' </summary>
    Public Function CheckTableExists(ByVal tableName As String) As Boolean
        Dim sql As String = "SELECT *  FROM OUTB T0 Where T0.TableName = '%0'"
        Try
            Dim rst As SAPbobsCOM.Recordset
            rst = B1Addon.b.SBOAddOn.GetRecordset()
            rst.DoQuery(sql.Replace("%0", Replace(tableName, "'", "''")))

            If rst.RecordCount = 0 Then
                Return False
            Else
                Return True
            End If
           
        Catch ex As Exception
            Throw ex
        End Try
    End Function


#End Region

End Class
