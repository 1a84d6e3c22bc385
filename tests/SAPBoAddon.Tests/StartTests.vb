Imports System.Threading

''' <summary>
''' The add-on's start (Program.Main) run inside the test process, on a thread of its own, with the
''' client's commands on its standard input.
''' </summary>
Public Class StartTests
    ''' <summary>Gives the lines, then waits for ever: the end of input would shut the client down,
    ''' and the framework ends the process when the client shuts down.</summary>
    Private Class EndlessInput
        Inherits TextReader
        Private ReadOnly lines As Queue(Of String)

        Public Sub New(ByVal ParamArray lines() As String)
            Me.lines = New Queue(Of String)(lines)
        End Sub

        Public Overrides Function ReadLine() As String
            SyncLock lines
                If lines.Count > 0 Then Return lines.Dequeue()
            End SyncLock
            Thread.Sleep(Timeout.Infinite)
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub AuthorisationMenuOpensItsScreenWithItsLayout()
        File.Copy(Addon.SchemaFile(), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "inprocess.db"), True)
        Dim output As New StringWriter
        Dim console = System.Console.Out
        System.Console.SetIn(New EndlessInput("menu PELVIVIO_AU_Authorise", "form"))
        System.Console.SetOut(TextWriter.Synchronized(output))
        Try
            Dim addon As New Thread(AddressOf SAPBoAddon.Program.Main) With {.IsBackground = True}
            addon.SetApartmentState(ApartmentState.STA)
            addon.Start()
            Dim waited = Stopwatch.StartNew()
            While Not output.ToString().Contains("row 2:") AndAlso waited.Elapsed.TotalSeconds < 60
                Thread.Sleep(200)
            End While
        Finally
            System.Console.SetOut(console)
        End Try

        Dim text = output.ToString()
        Assert.Contains("SAPBoAddon is runing.", text)
        Assert.Contains("[Form] PELVIVIO_AU_AUTS_1 (PELVIVIO_AU_AUTS) ""权限设置  —（未授权版本）""", text)
        Assert.Contains("columns: col_f ""#"" | col_0 ""用户"" | col_1 ""用户代码"" | col_2 ""用户名称""", text)
        Assert.Contains("row 2:  | 2 | clerk | Clerk", text)
    End Sub

    <Fact>
    Public Sub HelpersSendAQueryAsAMessageAndReadAUserTable()
        ' B1Assistant.SendMessage and B1Data.B1DataTable, which no screen calls, on the add-on's connection.
        Dim database = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "inprocess.db")
        ' a journal left by an earlier run would be replayed onto the new copy
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "inprocess.db-*")
            File.Delete(f)
        Next
        File.Copy(Addon.SchemaFile(), database, True)
        Dim connection = B1Connections.CreateInstance()
        Assert.Equal(0, connection.Init("ClientConnection", "", B1Connections.ConnectionType.SingleSignOn))

        ' a failing send shows a message box and waits
        Assert.True(Tasks.Task.Run(Sub() Call New B1Assistant.SendMessage(connection.SBOApp, connection.SBOCompany).SendMessage(
            "Users", {"clerk"}, "SELECT USER_CODE, U_NAME FROM OUSR ORDER BY USERID", "12")).Wait(60000))
        Dim table As New B1Data.B1DataTable("@PELVIVIO_AU_TARGET", connection.SBOCompany, Nothing, CreateColumn:=True)

        Assert.Equal("clerk", Addon.Value("SELECT USER_CODE FROM OAIB JOIN OUSR ON USERID = UserSign", database))
        Assert.Equal("manager|12|manager,clerk|12|clerk,gone|12|gone", Addon.Value("SELECT GROUP_CONCAT(Value || '|' || ObjType || '|' || KeyStr) FROM (SELECT * FROM ALR3 WHERE Location = 0 ORDER BY Line)", database))
        Assert.Equal("manager,Clerk,Gone", Addon.Value("SELECT GROUP_CONCAT(Value) FROM (SELECT * FROM ALR3 WHERE Location = 1 ORDER BY Line)", database))
        Assert.True(table.Columns.Contains("U_Target"))
    End Sub
End Class
