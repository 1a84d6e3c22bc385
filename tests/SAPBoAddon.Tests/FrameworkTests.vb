''' <summary>
''' The framework's own screens (A2-A7), each reached from the add-on's start as a user reaches it.
''' </summary>
Public Class FrameworkTests
    ''' <summary>
    ''' Seeds two targets: T1 of type 3-F, and T2 of type 4-I whose group is T1's target value.
    ''' RightsLinesAreChosenSetSavedAndDeleted starts on this data, so its choose commands have rows
    ''' to pick from.
    ''' </summary>
    Private Const Targets As String = "INSERT INTO [@PELVIVIO_AU_TARGET] (Code, Name, U_Target, U_TagName, U_TagType, U_Group) VALUES " &
        "('T1', 'T1', 'PELVIVIO_AU_TARGET', '权限对象', '3-F', ''), ('T2', 'T2', 'Group', '组', '4-I', 'PELVIVIO_AU_TARGET')"

    <Fact>
    Public Sub AboutShowsTheProductAndTheLicenceState()
        ' Start copies the schema database to a new company database and deletes
        ' SAPBoAddonConfig.xml, so each run begins without saved settings; "form" prints the open
        ' form and its items into the output that the asserts search.
        Dim output = Addon.Start("menu PELVIVIO_SYS_ABOUT", "form")

        ' The form UID expected here is the form type with _1 appended.
        Assert.Contains("[Form] PELVIVIO_SYS_ABOUT_1 (PELVIVIO_SYS_ABOUT) ""关于解决方案""", output)
        Assert.Contains("Solution EDIT = ""SAPBoAddon""", output)
        Assert.Contains("Version EDIT = ""1.0.0.0""", output)
        Assert.Contains("Copyright EDIT = ""Copyright © PELVIVIO""", output)
        Assert.Contains("Status EDIT = ""未授权版本""", output)
    End Sub

    <Fact>
    Public Sub TargetsAreAddedAndATakenCodeIsRefused()
        ' There are three saves through button 1: T1, then T2 grouped under T1's target, then T1
        ' again with another target. The third one reuses the code T1.
        Dim output = Addon.Start("menu PELVIVIO_AU_AuTarget",
            "set Code T1", "set Target PELVIVIO_AU_TARGET", "select TagType 3-F", "click 1",
            "set Code T2", "set Target Group", "select TagType 4-I", "set Group PELVIVIO_AU_TARGET", "click 1",
            "set Code T1", "set Target Other", "click 1")

        Assert.Equal("PELVIVIO_AU_TARGET", Addon.Value("SELECT U_Group FROM [@PELVIVIO_AU_TARGET] WHERE Code = 'T2'"))
        ' T1 still holds its first target, so the refused third save changed nothing in that row.
        Assert.Equal("PELVIVIO_AU_TARGET", Addon.Value("SELECT U_Target FROM [@PELVIVIO_AU_TARGET] WHERE Code = 'T1'"))
        Assert.Contains("UNIQUE constraint failed", output)
    End Sub

    <Fact>
    Public Sub RightsLinesAreChosenSetSavedAndDeleted()
        Dim output = Addon.StartOn(Targets, "menu PELVIVIO_AU_Authorise",
            "click add", "select mtx_1 col_3 1 3-F", "choose mtx_1 col_4 1 *",
            "click add", "select mtx_1 col_3 2 4-I", "choose mtx_1 col_4 2 *", "choose mtx_1 col_6 2 *",
            "clickcell mtx_0 col_f 2",
            "click 8", "click 1",
            "clickcell mtx_1 col_f 1", "click del", "form")

        ' The click on another user with unsaved lines was refused: every line is the manager's.
        Assert.Contains("row 1: 2 | 1 | 4-I | PELVIVIO_AU_TARGET | 权限对象 | Group | 组 | R", output)
        ' One line is left in the table: LineId 2, with Group as its sub-target and R as its
        ' value.
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_AU_AUTHORISE]"))
        Assert.Equal("Group", Addon.Value("SELECT U_SubTarget FROM [@PELVIVIO_AU_AUTHORISE] WHERE DocEntry = 1 AND LineId = 2 AND U_AuthValue = 'R'"))
    End Sub

    <Fact>
    Public Sub SavingAfterADeletedLineLeavesNoStaleLine()
        Addon.StartOn("INSERT INTO [@PELVIVIO_AU_AUTHORISE] (DocEntry, LineId, U_Type, U_Target, U_SubTarget, U_AuthValue) VALUES " &
            "(1, 1, '3-F', 'X1', '', 'N'), (1, 2, '3-F', 'X2', '', 'N'), (1, 3, '3-F', 'X3', '', 'N')",
            "menu PELVIVIO_AU_Authorise", "clickcell mtx_1 col_f 2", "click del", "select mtx_1 col_8 2 R", "click 1")

        ' The third line is saved again as the second; no copy of it stays behind under its old number.
        Assert.Equal(2L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_AU_AUTHORISE]"))
        Assert.Equal("X3", Addon.Value("SELECT U_Target FROM [@PELVIVIO_AU_AUTHORISE] WHERE LineId = 2 AND U_AuthValue = 'R'"))
    End Sub

    <Fact>
    Public Sub RightsAreInForce()
        ' Under DocEntry 1, the form PELVIVIO_AU_AUTS is denied and the target form is read-only.
        ' Its Group item is denied, its Name item is read-only, and the password menu is denied.
        ' The one About line sits under DocEntry 2.
        Dim output = Addon.StartOn("INSERT INTO [@PELVIVIO_AU_AUTHORISE] (DocEntry, LineId, U_Type, U_Target, U_SubTarget, U_AuthValue) VALUES " &
            "(1, 1, '3-F', 'PELVIVIO_AU_AUTS', '', 'N'), (1, 2, '3-F', 'PELVIVIO_AU_TARGET', '', 'R'), (1, 3, '4-I', 'PELVIVIO_AU_TARGET', 'Group', 'N'), " &
            "(1, 4, '4-I', 'PELVIVIO_AU_TARGET', 'Name', 'R'), (1, 5, '3-F', 'PELVIVIO_DbSetPassword', '', 'N'), (2, 1, '3-F', 'PELVIVIO_SYS_ABOUT', '', 'N')",
            "menus", "menu PELVIVIO_AU_Authorise", "menu PELVIVIO_AU_AuTarget", "form", "set Code T9", "click 1", "menu PELVIVIO_SYS_ABOUT", "form")

        Assert.Contains("用户没有权限打开窗体[PELVIVIO_AU_AUTS]", output)
        ' R on the Name item leaves it shown but disabled, while N on the Group item hides it.
        Assert.Contains("Name EDIT = """" disabled", output)
        Assert.Contains("Group EDIT = """" hidden", output)
        ' With read-only rights on the target form, clicking 1 with Code T9 adds no row.
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_AU_TARGET]"))
        ' The N line on PELVIVIO_DbSetPassword keeps that menu out of the whole output, the menus
        ' listing included.
        Assert.DoesNotContain("PELVIVIO_DbSetPassword", output)
        ' The About form still opens, so the About line under DocEntry 2 does not apply to this
        ' logon.
        Assert.Contains("[Form] PELVIVIO_SYS_ABOUT_1", output)
    End Sub

    <Fact>
    Public Sub PasswordSettingsAreWrittenEncodedAndReadBack()
        ' Items 4, 6 and 10 get the server, database and password, and "answer 1" replies to a
        ' prompt. After the close, the screen is opened again so its items show what was read back
        ' from the saved file.
        Dim output = Addon.Start("menu PELVIVIO_DbSetPassword",
            "set 4 server", "set 6 SBODemo", "set 10 secret", "answer 1", "click 1", "close",
            "menu PELVIVIO_DbSetPassword", "form")

        Assert.Contains("配置文件为空，请与管理员联系！", output)
        Assert.Contains("4 EDIT = ""server""", output)
        Assert.Contains("6 EDIT = ""SBODemo""", output)
        ' The password typed into item 10 comes back in item 11, which is hidden.
        Assert.Contains("11 EDIT = ""secret"" hidden", output)
        Dim file = IO.File.ReadAllText(Path.Combine(Addon.Folder, "SAPBoAddonConfig.xml"))
        ' Neither the database name nor the password appears in the saved file as it was typed.
        Assert.DoesNotContain("SBODemo", file)
        Assert.DoesNotContain("secret", file)
    End Sub

    <Fact>
    Public Sub PickListSearchSelectsARowAndChoosingItOpensTheDocument()
        ' The pick list of the sea quote's search: quotes 1 and 3 of customer C001 are listed; the search
        ' text selects the row whose document number starts with it, and "3" hands the choice on.
        Dim output = Addon.StartOn("INSERT INTO [@PELVIVIO_SE_OQOT] (DocEntry, DocNum, Object, U_CardCode, U_Status, U_SerialNum) VALUES " &
            "(1, 1, 'PELVIVIO_SE_Quote', 'C001', 'P', 'SQ-0001'), (2, 2, 'PELVIVIO_SE_Quote', 'C002', 'P', 'SQ-0002'), (3, 3, 'PELVIVIO_SE_Quote', 'C001', 'P', 'SQ-0003')",
            "menu PELVIVIO_SE_QuoteFind", "clickcell Grid IsFind 5", "click 1", "set txt1_1 C001", "click 1", "form",
            "set 6 3", "click 3", "form")

        ' Quote 2 belongs to C002, so the customer criterion C001 leaves two of the three rows.
        Assert.Contains("grd_0 GRID grid, 2 rows", output)
        ' Item 154 of the opened document shows SQ-0003, the serial number of quote 3, so the
        ' search text "3" selected DocNum 3 rather than 1.
        Assert.Contains("154 EDIT = ""SQ-0003""", output)
    End Sub
End Class
