Imports System.Xml

''' <summary>
''' The framework's rules that every screen rests on (A8, A9), reached from the add-on's start.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub MessageLineOpensItsLinkedDocument()
        ' A received message (as the client keeps it) whose first column links to authorisation targets;
        ' line 1 names another object than its link, so its link opens nothing.
        Dim output = Addon.StartOn("INSERT INTO [@PELVIVIO_AU_TARGET] (Code, Name, U_Target, U_TagType) VALUES ('T1', 'Targets', 'PELVIVIO_AU_TARGET', '3-F'), ('T2', 'Group', 'Group', '4-I');" &
            "INSERT INTO OALR (Code, Subject, UserText) VALUES (1, 'Targets', '');" &
            "INSERT INTO ALR3 (Code, Location, Line, ColName, Value, ObjType, KeyStr) VALUES " &
            "(1, 0, 0, 'Target', 'T1', 'PELVIVIO_AU_TARGET', 'T1'), (1, 0, 1, 'Target', 'T2', 'PELVIVIO_AU_TARGET', 'T2'), " &
            "(1, 1, 0, 'ObjectCode', '2', '', ''), (1, 1, 1, 'ObjectCode', 'PELVIVIO_AU_TARGET', '', ''), " &
            "(1, 2, 0, 'KeyItemUID', 'Code', '', ''), (1, 2, 1, 'KeyItemUID', 'Code', '', ''), " &
            "(1, 3, 0, 'FormFile', 'PELVIVIO_AU_TARGETForm.srf', '', ''), (1, 3, 1, 'FormFile', 'PELVIVIO_AU_TARGETForm.srf', '', '')",
            "message 1", "link 6 C0 1", "forms", "link 6 C0 2", "form")

        Assert.DoesNotContain("[Form] PELVIVIO_AU_TARGET_1 (PELVIVIO_AU_TARGET) ""权限对象"" active", output.Substring(0, output.IndexOf("> link 6 C0 2")))
        Assert.Contains("[Form] PELVIVIO_AU_TARGET_1 (PELVIVIO_AU_TARGET) ""权限对象"" mode=OK_MODE", output)
        Assert.Contains("Code EDIT = ""T2"" disabled", output)
        Assert.Contains("Target EDIT = ""Group""", output)
    End Sub

    <Fact>
    Public Sub ScreenAndMenusAreTranslatedFromTheLanguagePackage()
        Addon.SchemaFile()
        Dim folder = Path.Combine(Addon.Folder, "LanguagePackage", "ln_Chinese")
        Directory.CreateDirectory(folder)
        Try
            Dim form As New XmlDocument
            form.Load(Path.Combine(Addon.Folder, "Form", "PELVIVIO_SYS_ABOUTForm.srf"))
            Dim package = New SAPBoAddonUI.Translater().CreateLanguagePackage(form)
            package.Title = "About the solution"
            package.SaveTo(Path.Combine(folder, "PELVIVIO_SYS_ABOUT.xml"))
            File.WriteAllText(Path.Combine(folder, "Menus.xml"), "<Menus><MenuKeyValue MenuUID=""PELVIVIO_AU_Authorise"" MenuTitle=""Rights""/></Menus>")

            Dim output = Addon.Start("menus", "menu PELVIVIO_SYS_ABOUT", "form")

            Assert.Contains("PELVIVIO_AU_Authorise Rights", output)
            Assert.Contains("[Form] PELVIVIO_SYS_ABOUT_1 (PELVIVIO_SYS_ABOUT) ""About the solution""", output)
        Finally
            Directory.Delete(Path.Combine(Addon.Folder, "LanguagePackage"), True)
        End Try
    End Sub
End Class
