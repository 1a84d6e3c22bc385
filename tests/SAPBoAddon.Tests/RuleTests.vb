Imports System.Xml

''' <summary>
''' The framework's rules that every screen rests on (A8, A9), reached from the add-on's start
''' through the business module's screens.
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

        ' The output is cut at the second link command, so this assert covers only the first link
        ' and the forms listing after it.
        Assert.DoesNotContain("[Form] PELVIVIO_AU_TARGET_1 (PELVIVIO_AU_TARGET) ""权限对象"" active", output.Substring(0, output.IndexOf("> link 6 C0 2")))
        ' The second link opens the target form in OK mode on T2, the key the message line
        ' carries, with its key item Code disabled.
        Assert.Contains("[Form] PELVIVIO_AU_TARGET_1 (PELVIVIO_AU_TARGET) ""权限对象"" mode=OK_MODE", output)
        Assert.Contains("Code EDIT = ""T2"" disabled", output)
        Assert.Contains("Target EDIT = ""Group""", output)
    End Sub

    <Fact>
    Public Sub AddModeShowsTheNextNumberFromTheNumbering()
        ' The sea quote browses by DocEntry: in add mode its key shows the object's next number.
        Dim output = Addon.StartOn("INSERT INTO OCRD (CardCode, CardName) VALUES ('C001', 'Ocean Buyer');" &
            "UPDATE ONNM SET AutoKey = 5 WHERE ObjectCode = 'PELVIVIO_SE_Quote'",
            "menu PELVIVIO_SE_Quote", "menu 1282", "set CardCode C001", "set CardName Ocean Buyer", "click 1", "form")

        ' With AutoKey set to 5, the saved quote takes DocEntry 5, and the add-mode key then shows
        ' 6, the next number.
        Assert.Equal(5L, Addon.Value("SELECT DocEntry FROM [@PELVIVIO_SE_OQOT] WHERE U_CardCode = 'C001'"))
        Assert.Contains("DocEntry EDIT = ""6"" disabled", output)
    End Sub

    <Fact>
    Public Sub LineButtonsAddLinesAndDeleteTheSelectedOne()
        ' The numbering rules of an object, opened from its line of the document-number settings.
        Dim output = Addon.Start("menu PELVIVIO_FF_OrderNumber", "link mtx_0 ObjectCode 1",
            "click add", "click add", "clickcell mtx_0 col_f 1", "click del", "form")

        Assert.Contains("mtx_0 MATRIX matrix, 1 rows", output)
        Assert.Contains("row 1: 2 |", output)
    End Sub

    <Fact>
    Public Sub RowMenusAddALineAndDeleteTheRightClickedOne()
        Addon.Start("menu PELVIVIO_FF_ConditionTemp", "set FeeCode F001", "set FeeName Ocean freight",
            "cell mtx_0 col_1 1 Reefer", "rclick mtx_0 col_1 1", "menu 1292", "cell mtx_0 col_1 2 Ambient",
            "rclick mtx_0 col_1 1", "menu 1293", "click 1")

        ' GROUP_CONCAT joins the values of every saved line, so a bare Ambient means exactly one
        ' line was saved.
        Assert.Equal("Ambient", Addon.Value("SELECT GROUP_CONCAT(U_Condition) FROM [@PELVIVIO_FF_FCT1]"))
    End Sub

    <Fact>
    Public Sub AnEmptyMatrixIsNotSaved()
        Dim output = Addon.Start("menu PELVIVIO_FF_CreateVoucher", "click 1")

        ' Saving with no lines shows the matrix's empty-data message, and no header row is
        ' written.
        Assert.Contains("mtx_0表格内没有数据。", output)
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OCCV]"))
    End Sub

    <Fact>
    Public Sub ItemsAreEnabledByModeAndStatus()
        ' The sea sales order: its status is the system's when adding and a criterion when finding;
        ' an order being delegated (A) keeps its customer.
        Dim output = Addon.StartOn("INSERT INTO [@PELVIVIO_SE_OSOD] (DocEntry, DocNum, U_Status, U_CardCode) VALUES (1, 1, 'A', 'C001')",
            "menu PELVIVIO_SE_SalesOrder", "menu 1282", "form", "menu 1281", "form", "set DocEntry 1", "click 1", "form")
        ' After the split, index 0 holds the text before the first dump; then come the add-mode
        ' form (1), the find-mode form (2) and the found order (3).
        Dim forms = output.Split(New String() {"[Form] "}, StringSplitOptions.None)

        ' In add mode the status combo, item 7, is disabled and CardCode is empty.
        Assert.Matches("\n  7 COMBO_BOX [^\n]* disabled\n", forms(1))
        Assert.Contains(vbLf & "  CardCode EDIT = """"" & vbLf, forms(1))
        ' In find mode, item 7's line ends right after its closing brace, so no disabled flag
        ' follows it.
        Assert.Matches("\n  7 COMBO_BOX [^\n]*\}\n", forms(2))
        ' The found order has status A, so its customer item is disabled.
        Assert.Contains("CardCode EDIT = ""C001"" disabled", forms(3))
    End Sub

    <Fact>
    Public Sub AChosenRecordFillsItsItemAndTheFormIsToBeUpdated()
        ' With one saved record, menu 1291 brings it up. Choosing F002 for FeeCode must switch the
        ' form to UPDATE_MODE, and clicking 1 then saves it.
        Dim output = Addon.StartOn("INSERT INTO OITM (ItemCode, ItemName) VALUES ('F001', 'Ocean freight'), ('F002', 'Customs fee');" &
            "INSERT INTO [@PELVIVIO_FF_OFCT] (DocEntry, DocNum, U_FeeCode, U_FeeName) VALUES (1, 1, 'F001', 'Ocean freight')",
            "menu PELVIVIO_FF_ConditionTemp", "menu 1291", "choose FeeCode F002", "form", "click 1")

        Assert.Contains("mode=UPDATE_MODE", output)
        Assert.Contains("FeeCode EDIT = ""F002""", output)
        Assert.Equal("F002", Addon.Value("SELECT U_FeeCode FROM [@PELVIVIO_FF_OFCT] WHERE DocEntry = 1"))
    End Sub

    <Fact>
    Public Sub ScreenAndMenusAreTranslatedFromTheLanguagePackage()
        ' SchemaFile runs first, so the start folder and its Form folder exist before the package
        ' is written into the folder.
        Addon.SchemaFile()
        Dim folder = Path.Combine(Addon.Folder, "LanguagePackage", "ln_Chinese")
        Directory.CreateDirectory(folder)
        Try
            Dim form As New XmlDocument
            form.Load(Path.Combine(Addon.Folder, "Form", "PELVIVIO_SYS_ABOUTForm.srf"))
            ' The package is built from the About screen's form file, and only its title is
            ' changed.
            Dim package = New SAPBoAddonUI.Translater().CreateLanguagePackage(form)
            package.Title = "About the solution"
            package.SaveTo(Path.Combine(folder, "PELVIVIO_SYS_ABOUT.xml"))
            ' Menus.xml gives one menu a new title, and the menus command must list the menu under
            ' that title.
            File.WriteAllText(Path.Combine(folder, "Menus.xml"), "<Menus><MenuKeyValue MenuUID=""PELVIVIO_AU_Authorise"" MenuTitle=""Rights""/></Menus>")

            Dim output = Addon.Start("menus", "menu PELVIVIO_SYS_ABOUT", "form")

            Assert.Contains("PELVIVIO_AU_Authorise Rights", output)
            Assert.Contains("[Form] PELVIVIO_SYS_ABOUT_1 (PELVIVIO_SYS_ABOUT) ""About the solution""", output)
        Finally
            ' The package folder is removed even when an assert fails, because every test shares
            ' this start folder and would otherwise see translated screens.
            Directory.Delete(Path.Combine(Addon.Folder, "LanguagePackage"), True)
        End Try
    End Sub
End Class
