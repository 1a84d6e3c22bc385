Imports System.IO
Imports SAPBoAddon.B1Connections
Imports SAPBoAddon.B1AddonBase
Imports System.Runtime.InteropServices.Marshal

Namespace BoAddon
    ''' <summary>
    ''' Base class for the add-on process. Constructing a subclass runs the whole startup and then
    ''' blocks in the message loop, so the constructor does not return while the add-on runs.
    ''' </summary>
    Public MustInherit Class BoAddonBase


        Private _B1Connected As Boolean
        Private Shared _BoAddonBase As BoAddonBase

#Region "abstract Property Defined"
        ''' <summary>
        ''' ConnectB1 passes both properties to Addon.Connected to identify the add-on and choose
        ''' the connection type.
        ''' </summary>
        Protected MustOverride ReadOnly Property addOnIdentifier() As String
        Protected MustOverride ReadOnly Property ConnectionType As B1Connections.ConnectionType
#End Region


#Region " Construtor/Destrucotor "

        ''' <summary>
        ''' Logs a start timestamp and, once Initialization returns, the whole seconds elapsed.
        ''' Because Initialization ends in Application.Run, that second line is written only after
        ''' the loop ends.
        ''' </summary>
        Public Sub New()
            Dim seconds As Integer
            Dim nowBefore As Date = Date.Now
            Console.WriteLine("**************************************开始计时 BoAddonBase.Initialization***************************************************************" + nowBefore.ToString("yyyy-MM-dd HH:mm:ss.fff"))
            Me.Initialization()
            seconds = DateDiff(DateInterval.Second, nowBefore, Date.Now)
            Console.WriteLine("**************************************结束计时***************************************************************" + seconds.ToString)
        End Sub


#End Region


#Region "Public Property"

        ''' <summary>
        ''' Current process name, used both for the duplicate-process search and in error messages.
        ''' </summary>
        Public ReadOnly Property ProceesName() As String
            Get
                Return Process.GetCurrentProcess.ProcessName
            End Get
        End Property


        Public Overridable ReadOnly Property BoAddonBizSign() As String
            Get
                Return "BoAddonBiz_"
            End Get
        End Property

        ''' <summary>
        ''' Startup proceeds only when getExistProcess() is below this limit. That function returns
        ''' 0, so the default of 1 always passes, while an override of 0 or less stops startup with
        ''' the instance-exists message.
        ''' </summary>
        Public Overridable ReadOnly Property RunLimit() As Integer
            Get
                Return 1
            End Get
        End Property


        ''' <summary>
        ''' Folder that LoadAllBusiness scans for business assemblies.
        ''' </summary>
        Public Overridable ReadOnly Property WorkFolder() As String
            Get
                Return Addon.FolderWork
            End Get
        End Property

#End Region

#Region "Private Method"

        ''' <summary>
        ''' Runs startup in a fixed order: process check, connection to B1, loading of business
        ''' DLLs, raising et_AddonIsRuning, then the message loop. Any exception ends startup and is
        ''' shown in a message box titled with the application title, so it does not reach the
        ''' constructor's caller.
        ''' </summary>
        Private Sub Initialization()
            Try
                Dim nowBefore As Date
                Dim seconds As Integer
                nowBefore = Date.Now
                Console.WriteLine(" 开始计时 检查线程 " + nowBefore.ToString("yyyy-MM-dd HH:mm:ss.fff") + " ***************************************************************")
                If getExistProcess() < RunLimit Then '小于限制数才启动
                    seconds = DateDiff(DateInterval.Second, nowBefore, Date.Now)
                    Console.WriteLine(" 结束计时 检查线程 " + Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "  " + seconds.ToString + " ***************************************************************")

                    nowBefore = Date.Now
                    Console.WriteLine(" 开始计时 连接B1 " + nowBefore.ToString("yyyy-MM-dd HH:mm:ss.fff") + " ***************************************************************")
                    ' A nonzero return from ConnectB1 throws, so the event raising and message
                    ' loop below run only after a successful connection.
                    If ConnectB1() = 0 Then '连接到SBO
                        seconds = DateDiff(DateInterval.Second, nowBefore, Date.Now)
                        Console.WriteLine(" 结束计时 连接B1 " + Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "  " + seconds.ToString + " ***************************************************************")

                        nowBefore = Date.Now
                        Console.WriteLine(" 开始计时 加载DLL " + nowBefore.ToString("yyyy-MM-dd HH:mm:ss.fff") + " ***************************************************************")
                        LoadAllBusiness(WorkFolder)
                        seconds = DateDiff(DateInterval.Second, nowBefore, Date.Now)
                        Console.WriteLine(" 结束计时 加载DLL " + Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "  " + seconds.ToString + " ***************************************************************")

                        nowBefore = Date.Now
                        Console.WriteLine(" 开始计时 Add-On事件 " + nowBefore.ToString("yyyy-MM-dd HH:mm:ss.fff") + " ***************************************************************")
                    Else
                        Throw New Exception(Me.ProceesName + "连接B1失败。")
                    End If

                    ' Reached only on a successful connection, since the Else branch throws.
                    Dim adevent As New AddonEvent(EnumBaseEventType.et_AddonIsRuning) '发送事件
                    seconds = DateDiff(DateInterval.Second, nowBefore, Date.Now)
                    Console.WriteLine(" 结束计时 Add-On事件 " + Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "  " + seconds.ToString + " ***************************************************************")

                    nowBefore = Date.Now
                    Console.WriteLine(" 开始计时 RaiseAddonEvent事件 " + nowBefore.ToString("yyyy-MM-dd HH:mm:ss.fff") + " ***************************************************************")
                    ' BeforeEvent False with ActionSucess True marks this as the after-event of a
                    ' successful start.
                    adevent.BeforeEvent = False : adevent.ActionSucess = True : Addon.SBOAddOn.RaiseAddonEvent(adevent, True)
                    seconds = DateDiff(DateInterval.Second, nowBefore, Date.Now)
                    Console.WriteLine(" 结束计时 RaiseAddonEvent事件 " + Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "  " + seconds.ToString + " ***************************************************************")
                    ' Application.Run with no form blocks this thread until the application's
                    ' message loop is exited.
                    Application.Run()
                Else
                    Throw New Exception(Me.ProceesName + "已存在实例。")
                End If
            Catch ex As Exception


                MessageBox.Show(ex.Message, My.Application.Info.Title)
            End Try

        End Sub


        ''' <summary>
        ''' Kills every other process with the same name in the current session and returns 0, so a
        ''' new start replaces older instances rather than being refused. If Kill fails, the
        ''' exception propagates to Initialization and startup ends there.
        ''' </summary>
        Private Function getExistProcess() As Integer
            Try
                Dim cps As Process() = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
                Dim intExistedNop As Integer = 0
                For Each cp As Process In cps
                    ' Processes in other sessions are left running.
                    If cp.Id <> Process.GetCurrentProcess.Id Then
                        If cp.SessionId = Process.GetCurrentProcess.SessionId Then
                            cp.Kill()
                        End If

                    End If
                Next
                Return intExistedNop
            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

#Region "B1 Connection Property"

        Public ReadOnly Property B1Connected() As Boolean
            Get
                Return _B1Connected
            End Get
        End Property


        ''' <summary>
        ''' GetCommandLineArgs holds the executable path at index 0. A length of 1 therefore means
        ''' there are no arguments, and the connection string comes from B1Connections; otherwise
        ''' the first argument is used as given.
        ''' </summary>
        Private ReadOnly Property ConnectString() As String
            Get
                If Environment.GetCommandLineArgs.Length = 1 Then
                    Return B1Connections.CreateInstance().connStr
                Else
                    Return Environment.GetCommandLineArgs().GetValue(1).ToString
                End If
            End Get
        End Property

#End Region


#Region "B1 Connection Method"

        ''' <summary>
        ''' Returns the code from Addon.Connected unchanged and records success (code 0) in
        ''' B1Connected.
        ''' </summary>
        Protected Overridable Function ConnectB1() As Integer

            Try
                Dim ret As Integer = Addon.Connected(Me.ConnectString, Me.addOnIdentifier, Me.ConnectionType)
                Me._B1Connected = (ret = 0)
                Return ret
            Catch ex As Exception
                Throw ex
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Scans only the top level of WorkFolder for files named like "BoAddonBiz_*.dll", such as
        ''' "BoAddonBiz_About.dll", and loads each one from its bytes into a business console; the
        ''' instances are not kept. et_BusinessToLoad is raised once afterwards, even when no file
        ''' matched.
        ''' </summary>
        Protected Overridable Sub LoadAllBusiness(ByVal WorkFolder As String)
            Dim arrFiles As String()
            Dim arrFile As String

            arrFiles = Directory.GetFiles(WorkFolder)
            For Each arrFile In arrFiles
                If getFileName(arrFile) Like BoAddonBizSign & "*" & ".dll" Then
                    Dim BusinessInstance As B1BusinessConsole
                    ' Loading from the bytes read into memory leaves the DLL file unlocked on
                    ' disk.
                    BusinessInstance = CreateBusinessConsoleInstance(File.ReadAllBytes(arrFile))
                    '启动Business类
                    '初始化Business类
                    '注册Business类中的Form/Menu
                End If
            Next

            Dim adevent = New AddonEvent(EnumBaseEventType.et_BusinessToLoad)
            adevent.BeforeEvent = False : adevent.ActionSucess = True : Addon.SBOAddOn.RaiseAddonEvent(adevent, True)
        End Sub

        ''' <summary>
        ''' Returns the file name only for paths that look rooted, such as "C:\work\a.dll" or
        ''' "/opt/a.dll". Any other path, including a relative or UNC path, yields an empty name
        ''' that never matches the business-DLL pattern.
        ''' </summary>
        Private Function getFileName(ByVal filePath As String) As String
            Dim fileName As String = ""
            If filePath Like "*:\*" OrElse filePath Like "/*" Then
                fileName = IO.Path.GetFileName(filePath.Replace("\", "/"))
            End If

            Return fileName
        End Function

        ''' <summary>
        ''' Loads the assembly from raw bytes and asks B1BusinessConsole.CreateInInstance for the
        ''' console it contains. An invalid image makes Assembly.Load throw, which ends startup
        ''' through Initialization's handler.
        ''' </summary>
        Private Function CreateBusinessConsoleInstance(ByVal asmFile As Byte()) As B1BusinessConsole

            Dim oBusinessInstance As B1BusinessConsole = Nothing

            Dim asmb As Reflection.Assembly = System.Reflection.Assembly.Load(asmFile)

            If asmb IsNot Nothing Then
                oBusinessInstance = B1BusinessConsole.CreateInInstance(asmb)
            End If


            Return oBusinessInstance

        End Function

    End Class

End Namespace
