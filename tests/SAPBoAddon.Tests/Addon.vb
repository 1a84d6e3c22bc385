Imports System.Diagnostics
Imports System.Xml
Imports SqlServer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The add-on started as the README starts it: a start folder holding the add-on, a new company
''' database with the schema of 001 installed by Transform and the users clerk and gone (locked) beside
''' the company's manager, who is logged on, and the client's commands on standard input.
''' </summary>
Public Module Addon
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sapboaddon" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Database As String = Path.Combine(Folder, "company.db")
    Public ReadOnly Schema As String = Path.Combine(Folder, "schema.db")

    ''' <summary>Runs the add-on on a new company database with these commands; returns its output.</summary>
    Public Function Start(ParamArray commands() As String) As String
        Return StartOn(Nothing, commands)
    End Function

    ''' <summary>Runs the add-on on a new company database, first given this SQL.</summary>
    Public Function StartOn(ByVal sql As String, ParamArray commands() As String) As String
        SchemaFile()
        For Each f In Directory.GetFiles(Folder, "company.db*")
            File.Delete(f)
        Next
        File.Copy(Schema, Database)
        File.Delete(Path.Combine(Folder, "SAPBoAddonConfig.xml"))
        If sql IsNot Nothing Then Value(sql)
        Return Again(commands)
    End Function

    ''' <summary>Runs the add-on again on the same database.</summary>
    Public Function Again(ParamArray commands() As String) As String
        Return Run("SAPBoAddon.exe", "ClientConnection", String.Join(vbLf, commands) & vbLf)
    End Function

    Public Function Value(ByVal sql As String, Optional ByVal file As String = Nothing) As Object
        Using connection As New SqlServerConnection("Data Source=" & If(file, Database))
            connection.Open()
            Dim command = connection.CreateCommand()
            command.CommandText = sql
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The database with the schema and the users, made once.</summary>
    Public Function SchemaFile() As String
        If Not File.Exists(Schema) Then Install()
        Return Schema
    End Function

    Private Sub Install()
        For Each f In Directory.GetFiles(Bin, "*", SearchOption.AllDirectories)
            Dim copy = Path.Combine(Folder, f.Substring(Bin.Length).TrimStart(Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            File.Copy(f, copy)
        Next
        For Each config In {"SAPBoAddon.exe.config", "Transform.exe.config"}
            Dim xml As New XmlDocument
            xml.Load(Path.Combine(Folder, config))
            CType(xml.SelectSingleNode("//appSettings/add[@key='CompanyDatabase']"), XmlElement).SetAttribute("value", Schema)
            xml.Save(Path.Combine(Folder, config))
        Next
        Dim s = Path.GetFullPath(Path.Combine(Bin, "../../../../../001_BoAddonBizFreightForwarder/src/BoAddonBiz_FreightForwarder/Schema"))
        For Each job In {"tables Tables.xml", "objects Objects.xml", "procedures Procedures.sql"}
            Dim words = job.Split(" "c)
            Run("Transform.exe", words(0) & " """ & Path.Combine(s, words(1)) & """", "")
        Next
        Value("INSERT INTO OUSR (USERID, USER_CODE, U_NAME, Locked) VALUES (2, 'clerk', 'Clerk', 'N'), (3, 'gone', 'Gone', 'Y')", Schema)
        Dim addonConfig As New XmlDocument
        addonConfig.Load(Path.Combine(Folder, "SAPBoAddon.exe.config"))
        CType(addonConfig.SelectSingleNode("//appSettings/add[@key='CompanyDatabase']"), XmlElement).SetAttribute("value", Database)
        addonConfig.Save(Path.Combine(Folder, "SAPBoAddon.exe.config"))
    End Sub

    Private Function Run(ByVal program As String, ByVal arguments As String, ByVal input As String) As String
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Folder, program) & """ " & arguments)
        start.WorkingDirectory = Folder
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(start)
            Dim errors = p.StandardError.ReadToEndAsync()
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim output = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException(program & " did not end:" & vbLf & output)
            End If
            Return output & errors.Result
        End Using
    End Function
End Module
