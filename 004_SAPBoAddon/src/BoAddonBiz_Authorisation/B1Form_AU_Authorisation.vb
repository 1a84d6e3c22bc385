' Edits the authorisation lines of each user. The form has two matrices. The user matrix mtx_0 is
' filled from OUSR with unlocked users. The detail matrix mtx_1 is bound to the
' @PELVIVIO_AU_AUTHORISE data source, and each line's DocEntry holds the signature of the user it
' belongs to. The item event handler routes the work. Selecting a user reloads the detail lines.
' The add and del buttons edit lines, and buttons 7, 8 and 9 set every line's value in col_8.
' Choose-from-lists restrict and fill the target and sub-target. Pressing item 1 in update mode
' writes every line back. Form mode is the shared state: edits move the form from OK to update
' mode, and switching users is refused until the form is back in OK mode.
Imports SAPbobsCOM

Namespace BoAddonBiz_Authorisation
    Public Class B1Form_AU_Authorisation
        Inherits B1Form

        ''' <summary>
        ''' Performs no validation, so every save passes this check.
        ''' </summary>
        Protected Overrides Function BeforeSaveCheckFormData() As Boolean
            Return True
        End Function

        Protected Overrides Sub FormInfoSetting(ByVal FormSetting As B1FormSetting)
            Me.FormSetting.FormType = "PELVIVIO_AU_AUTS"
            Me.FormSetting.FormFileName = "PELVIVIO_AU_AUTSForm.srf"
            Me.FormSetting.FormFileIsResource = True
        End Sub

        Protected Overrides Sub FormEditModeChange(ByVal frmEditMode As frmItemEditMode)

        End Sub

        Protected Overrides Sub InitializeForm(ByVal InitPar As B1FormInitializePar)
            Try
                Dim objForm As SAPbouiCOM.Form = Me.CurrentForm
                objForm.Freeze(True)

                Dim rsOnline As SAPbobsCOM.Recordset = Me.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim mtx_Boby As SAPbouiCOM.Matrix = objForm.Items.Item("mtx_0").Specific
                Dim dbd_Boby As SAPbouiCOM.DBDataSource = objForm.DataSources.DBDataSources.Item("OUSR")

                ' Only users whose Locked flag is 'N' are loaded. Querying the OUSR data source
                ' replaces its previous contents before the matrix is loaded from it.
                Dim cons As SAPbouiCOM.Conditions
                Dim con As SAPbouiCOM.Condition
                cons = New SAPbouiCOM.Conditions
                con = cons.Add()
                con.Alias = "Locked"
                con.CondVal = "N"
                con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                dbd_Boby.Query(cons)
                mtx_Boby.LoadFromDataSource()
                ' When at least one user is listed, the first row's col_f cell is clicked so that
                ' user is selected.
                If mtx_Boby.RowCount > 0 Then
                    mtx_Boby.Columns.Item("col_f").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                End If
                objForm.Freeze(False)
            Catch ex As Exception
                Throw New Exception("Initialize from faild. --" & ex.Message)
            End Try
        End Sub

#Region "ADO_Events_HeandlerRegister_PlaceHere"
        ''' <summary>
        ''' Runs actions in two phases. The before-action phase can cancel an event through
        ''' BubbleEvent. The after-action phase reacts to events that have completed.
        ''' </summary>
        Private Sub adoB1Form_AU_Authorisation_frm_ItemEvent(ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.frm_ItemEvent
            Try
                If pVal.BeforeAction Then
                    '创建业务逻辑
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then ChooseFormList(pVal)

                    ' The save runs before the framework handles button 1. At that point the form
                    ' is still in update mode, which InsertAuthorisationsData requires.
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "1" Then

                        InsertAuthorisationsData(pVal.FormUID)

                    End If

                    ' Clicks on the user matrix are cancelled unless the active form is in OK
                    ' mode, so the user cannot switch to another user while edits are unsaved.
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "mtx_0" Then

                        '禁止点击mtx_0
                        If SBOApp.Forms.ActiveForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then

                            BubbleEvent = False

                        End If

                    End If
                Else
                    ' ChooseFormList is called in both phases because it branches on BeforeAction
                    ' itself: it sets conditions before the list opens and copies the choice
                    ' afterwards.
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then ChooseFormList(pVal)

                    ' Row > 0 limits the reaction to data rows of the col_f column.
                    If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "mtx_0" AndAlso (pVal.ColUID = "col_f" And pVal.Row > 0) Then UserMatirxUserSelected(pVal.FormUID)

                    If pVal.ItemUID = "add" And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then AddButtonClick_AddNewLine(pVal.FormUID)

                    If pVal.ItemUID = "del" And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then DelButtonClick_DelLine(pVal.FormUID)

                    ' Item 7 maps to "A", item 8 to "R" and item 9 to "N" inside
                    ' SetAuthorisations.
                    If (pVal.ItemUID = "7" Or pVal.ItemUID = "8" Or pVal.ItemUID = "9") And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then SetAuthorisations(pVal.FormUID, pVal.ItemUID)
                End If
            Catch ex As Exception
                ' Exceptions rethrown by the helper methods below end up here and are shown in the
                ' status bar as errors.
                SBOApp.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            End Try

        End Sub
#End Region
#Region "events function"
        ''' <summary>
        ''' DocEntry and LineId together form the key the delete statement uses to find each stored
        ''' line.
        ''' </summary>
        Sub InsertAuthorisationsData(ByVal formUID As String)
            Dim key_fld() As String = {"DocEntry", "LineId"}
            Try
                Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
                ' Data is saved only in update mode. In any other mode, pressing item 1 writes
                ' nothing.
                If Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                    Dim Matrix_Data As SAPbouiCOM.Matrix = Form.Items.Item("mtx_1").Specific
                    Dim DBSource_Data As SAPbouiCOM.DBDataSource = Form.DataSources.DBDataSources.Item("@PELVIVIO_AU_AUTHORISE")
                    Dim rsOnline As SAPbobsCOM.Recordset = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    Dim s As Integer, v1 As String
                    ' Copies the current matrix edits into the data source, because the loop reads
                    ' from the data source and not from the matrix.
                    Matrix_Data.FlushToDataSource()
                    v1 = DBSource_Data.Size
                    For s = 0 To DBSource_Data.Size - 1

                        ' The progress text is built from placeholders. For 3 lines it shows
                        ' "saving 1/3." through "saving 3/3.".
                        SBOApp.StatusBar.SetText("saving %1/%0.".Replace("%1", s + 1).Replace("%0", v1), SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                        '保存数据
                        Dim v_strSQL_Data_Delete As String = B1Assistant.DBDataSource.ReturnDeleteSQL(DBSource_Data, s, key_fld)
                        ' The delete statement is built from row s before LineId is overwritten,
                        ' and the insert after it. This renumbers the saved lines contiguously:
                        ' data source rows 0, 1 and 2 are stored with LineId 1, 2 and 3.
                        DBSource_Data.SetValue("LineId", s, s + 1)
                        ' Every save stamps each line with the saving user and the server's date
                        ' and time, including lines that were not changed.
                        DBSource_Data.SetValue("U_UserSign", s, Me.SBOCompany.UserSignature)
                        DBSource_Data.SetValue("U_CreateDate", s, B1Assistant.B1Application.GetServerDatedbds())
                        DBSource_Data.SetValue("U_CreateTime", s, B1Assistant.B1Application.GetServerTimedbds())
                        Dim v_strSQL_Data_Insert As String = B1Assistant.DBDataSource.ReturnInsertSQL(DBSource_Data, s)
                        ' The delete and insert statements are joined with a newline and sent as
                        ' one batch, so each line is replaced in a single DoQuery.
                        Dim v_strSQL_Data As String = v_strSQL_Data_Delete & vbNewLine & v_strSQL_Data_Insert
                        rsOnline.DoQuery(v_strSQL_Data)
                    Next
                    SBOApp.StatusBar.SetText("done.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                End If
            Catch ex As Exception
                ' Every failure is reported with this fixed text. The item event handler displays
                ' it.
                Throw New Exception("save data faild.")
            End Try



        End Sub

        '选择目标或者主体的时候 -- 用来控制选项
        Sub ChooseFormList(ByVal pVal As B1AddonBase.B1ItemEvent)
            Try
                Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                oCFLEvento = pVal.ItemEvent
                Dim oForm As SAPbouiCOM.Form = SBOApp.Forms.Item(oCFLEvento.FormUID)
                Dim oCFL As SAPbouiCOM.ChooseFromList
                oCFL = oForm.ChooseFromLists.Item(oCFLEvento.ChooseFromListUID)
                ' In the before-action phase, conditions are built from the current row of mtx_1.
                ' In the after-action phase, the first selected record is copied into that row.
                If oCFLEvento.BeforeAction = True Then

                    Select Case pVal.FormTypeEx
                        Case "PELVIVIO_AU_AUTS"
                            Dim oCons As SAPbouiCOM.Conditions
                            Dim oCon As SAPbouiCOM.Condition
                            oCons = New SAPbouiCOM.Conditions
                            Select Case oCFL.UniqueID
                                ' The sub-target list is limited to records in the same group as
                                ' the row's col_4 value and of type "4-I". These are the
                                ' item-level entries that FormAuthorisation later reads through
                                ' U_SubTarget.
                                Case "CFL_SB"
                                    '条件1 主体组
                                    oCon = oCons.Add
                                    oCon.Alias = "U_Group"
                                    oCon.CondVal = SAPBoAddon.B1Assistant.Matrix.GetCellValue(oForm.Items.Item("mtx_1").Specific, "col_4", pVal.Row)
                                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                    oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND


                                    '条件2 FF类-主体
                                    oCon = oCons.Add
                                    oCon.Alias = "U_TagType"
                                    oCon.CondVal = "4-I"
                                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                    oCFL.SetConditions(oCons)
                                Case "CFL_TG"
                                    Dim rType As String = SAPBoAddon.B1Assistant.Matrix.GetCellValue(oForm.Items.Item("mtx_1").Specific, "col_3", pVal.Row)
                                    ' A row of type "4-I" picks its target from the form-level
                                    ' "3-F" records, because an item authorisation belongs to a
                                    ' form. Rows of any other type pick targets of the same type
                                    ' as col_3.
                                    If rType = "4-I" Then
                                        oCon = oCons.Add
                                        oCon.Alias = "U_TagType"
                                        oCon.CondVal = "3-F"
                                        oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                        oCFL.SetConditions(oCons)
                                    Else
                                        oCon = oCons.Add
                                        oCon.Alias = "U_TagType"
                                        oCon.CondVal = SAPBoAddon.B1Assistant.Matrix.GetCellValue(oForm.Items.Item("mtx_1").Specific, "col_3", pVal.Row)
                                        oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                        oCFL.SetConditions(oCons)
                                    End If

                            End Select
                    End Select
                Else
                    Dim oDataTable As SAPbouiCOM.DataTable
                    oDataTable = oCFLEvento.SelectedObjects
                    If Not oDataTable Is Nothing Then
                        If oDataTable.Rows.Count > 0 Then
                            Select Case pVal.FormTypeEx
                                Case "PELVIVIO_AU_AUTS"

                                    Select Case oCFL.UniqueID
                                        Case "CFL_TG"
                                            '选择查询目标
                                            Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_AU_AUTHORISE")
                                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(pVal.ItemUID).Specific
                                            ' The row is found in the data source by matching
                                            ' col_f against LineId, not by the matrix row number.
                                            Dim lineid As Object = SAPBoAddon.B1Assistant.Matrix.GetCellValue(oMatrix, "col_f", pVal.Row)
                                            Dim i As Int32
                                            For i = 0 To oDBDataSource.Size - 1
                                                If oDBDataSource.GetValue("LineId", i) = lineid Then

                                                    oDBDataSource.Offset = i
                                                    ' GetLineData first pulls the matrix row's unsaved
                                                    ' values into the data source at Offset i. This way,
                                                    ' SetLineData writes back those values together with
                                                    ' the two new fields instead of overwriting the
                                                    ' row's other edits.
                                                    oMatrix.GetLineData(pVal.Row)

                                                    ' Only the first selected record (index 0) is used,
                                                    ' even if several were chosen.
                                                    oDBDataSource.SetValue("U_Target", oDBDataSource.Offset, oDataTable.GetValue("U_Target", 0))
                                                    oDBDataSource.SetValue("U_TagName", oDBDataSource.Offset, oDataTable.GetValue("U_TagName", 0))

                                                    oMatrix.SetLineData(pVal.Row)


                                                    Exit For
                                                End If

                                            Next
                                        Case "CFL_SB"
                                            Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_AU_AUTHORISE")
                                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(pVal.ItemUID).Specific
                                            Dim lineid As Object = SAPBoAddon.B1Assistant.Matrix.GetCellValue(oMatrix, "col_f", pVal.Row)
                                            Dim i As Int32
                                            For i = 0 To oDBDataSource.Size - 1
                                                If oDBDataSource.GetValue("LineId", i) = lineid Then

                                                    oDBDataSource.Offset = i
                                                    oMatrix.GetLineData(pVal.Row)

                                                    oDBDataSource.SetValue("U_SubTarget", oDBDataSource.Offset, oDataTable.GetValue("U_Target", 0))
                                                    oDBDataSource.SetValue("U_SubTagName", oDBDataSource.Offset, oDataTable.GetValue("U_TagName", 0))

                                                    oMatrix.SetLineData(pVal.Row)


                                                    Exit For
                                                End If

                                            Next
                                    End Select
                                    ' Moving to update mode is what later lets pressing item 1
                                    ' save the change.
                                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                            End Select
                        End If
                    End If

                End If
            Catch ex As Exception
                Throw New Exception("ChooseFormList faild. " & ex.Message)
            End Try

        End Sub

        '用户菜单项目选择具体的用户后 
        Sub UserMatirxUserSelected(ByVal formUID As String)
            Dim oForm As SAPbouiCOM.Form
            Dim mtx_c As SAPbouiCOM.Matrix
            Dim mtx_h As SAPbouiCOM.Matrix
            Dim oDBDatasource As SAPbouiCOM.DBDataSource
            Dim i As Integer
            Dim v_strUserSign As String
            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition
            Try
                oForm = SBOApp.Forms.Item(formUID)
                ' The thrown message asks the user to save pending changes first. The handler
                ' shows it, and the detail lines are not reloaded.
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                    Throw New Exception("请先保存更改信息。")
                End If
                oForm.Freeze(True)
                mtx_h = oForm.Items.Item("mtx_0").Specific
                mtx_c = oForm.Items.Item("mtx_1").Specific
                oDBDatasource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_AU_AUTHORISE")
                ' For each selected user row, the detail data source is requeried. If several rows
                ' were selected, the last one's lines stay loaded.
                For i = 1 To mtx_h.RowCount
                    If mtx_h.IsRowSelected(i) Then
                        v_strUserSign = B1Assistant.Matrix.GetCellValue(mtx_h, "col_0", i)

                        oCons = New SAPbouiCOM.Conditions
                        oCon = oCons.Add()
                        oCon.Alias = "DocEntry"
                        oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                        ' The user's col_0 value is used as DocEntry. This ties each line to a
                        ' user, and FormAuthorisation queries it the same way through DocEntry =
                        ' UserSignature.
                        oCon.CondVal = v_strUserSign

                        oDBDatasource.Query(oCons)
                        mtx_c.LoadFromDataSource()

                    End If
                Next
                oForm.Freeze(False)
            Catch ex As Exception
                Throw New Exception(ex.Message & " user matrix selectd event faild.")
            End Try
        End Sub

        '添加一行数据
        Sub AddButtonClick_AddNewLine(ByVal formUID As String)
            Try
                Dim oForm As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
                Dim mtx_d As SAPbouiCOM.Matrix = oForm.Items.Item("mtx_1").Specific
                Dim mtx_h As SAPbouiCOM.Matrix = oForm.Items.Item("mtx_0").Specific
                Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_AU_AUTHORISE")

                ' The SetValue calls below write at oDBDataSource.Offset, so they rely on this
                ' helper leaving Offset on the new record.
                B1Assistant.DBDataSource.AddNewRecordTo(oForm, oDBDataSource, 1, "LineId")
                ' The owning user is taken from the first entry of the rows selected in mtx_0.
                Dim UserSign As String = B1Assistant.Matrix.GetCellValue(oForm.Items.Item("mtx_0").Specific, "col_0", B1Assistant.Matrix.GetSelectedRow(oForm.Items.Item("mtx_0").Specific, False)(0))

                oDBDataSource.SetValue("DocEntry", oDBDataSource.Offset, UserSign)
                oDBDataSource.SetValue("U_UserSign", oDBDataSource.Offset, SBOCompany.UserSignature)
                oDBDataSource.SetValue("U_CreateDate", oDBDataSource.Offset, B1Assistant.B1Application.GetServerDatedbds())
                oDBDataSource.SetValue("U_CreateTime", oDBDataSource.Offset, B1Assistant.B1Application.GetServerTimedbds())
                ' Appends one row at the end of the detail matrix for the new record.
                mtx_d.AddRow(1, -1)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                End If
            Catch ex As Exception
                Throw New Exception("AddButtonClick_AddLine faild." & ex.Message)
            End Try
        End Sub

        '删除某行数据
        Sub DelButtonClick_DelLine(ByVal formUID As String)
            Dim i As Integer, j As Integer
            Dim oForm As SAPbouiCOM.Form
            Dim mtx_c As SAPbouiCOM.Matrix
            Dim oDBDataSource As SAPbouiCOM.DBDataSource
            Dim v_lineid As String
            Dim rsOnline As SAPbobsCOM.Recordset
            Dim v_userSignNo As Integer, v_lineNo As Integer

            ' The placeholders are replaced only with integers parsed from the row, so the
            ' statement receives numbers and never raw cell text.
            Dim v_strSQL As String = "delete from [@PELVIVIO_AU_AUTHORISE] where DocEntry = %UserSign and LineId = %LineId "
            Try
                oForm = SBOApp.Forms.Item(formUID)
                mtx_c = oForm.Items.Item("mtx_1").Specific
                oDBDataSource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_AU_AUTHORISE")
                rsOnline = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Flushing first makes the data source match the matrix before records are matched
                ' and removed.
                mtx_c.FlushToDataSource()
                For i = mtx_c.RowCount To 1 Step -1 '倒序删除，避免行数错位情况
                    If mtx_c.IsRowSelected(i) Then

                        ' The owning user is read from col_1 and the line number from col_f.
                        ' Together they identify the stored line.
                        Dim v_strUserSign As String = B1Assistant.Matrix.GetCellValue(mtx_c, "col_1", i)
                        v_lineid = B1Assistant.Matrix.GetCellValue(mtx_c, "col_f", i)
                        ' The database delete runs immediately, without waiting for a save. If
                        ' either value does not parse as an integer, no database delete is sent,
                        ' but the line is still removed from the data source and the matrix.
                        If Integer.TryParse(v_strUserSign, v_userSignNo) And Integer.TryParse(v_lineid, v_lineNo) Then
                            rsOnline.DoQuery(v_strSQL.Replace("%UserSign", v_userSignNo.ToString()).Replace("%LineId", v_lineNo.ToString()))
                        End If
                        ' Walks backwards so that RemoveRecord does not shift the indexes still to
                        ' be visited.
                        For j = oDBDataSource.Size - 1 To 0 Step -1
                            If oDBDataSource.GetValue("DocEntry", j) = v_strUserSign AndAlso oDBDataSource.GetValue("LineId", j) = v_lineid Then
                                oDBDataSource.RemoveRecord(j)
                            End If
                        Next
                        mtx_c.DeleteRow(i)
                    End If
                Next
            Catch ex As Exception
                Throw New Exception("DelButtonClick_DelLine faild." & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Sets the authorisation value in col_8 on every detail row, not only the selected ones.
        ''' It does not change the form mode.
        ''' </summary>
        Sub SetAuthorisations(ByVal formUID As String, ByVal ItemUID As String)
            Dim oForm As SAPbouiCOM.Form
            Dim mtx_c As SAPbouiCOM.Matrix
            Dim i As Integer
            ' Starts as "A". Any ItemUID other than 7, 8 or 9 therefore writes "A".
            Dim v_strAuth As String = "A"
            Try
                oForm = SBOApp.Forms.Item(formUID)
                oForm.Freeze(True)
                mtx_c = oForm.Items.Item("mtx_1").Specific
                If ItemUID = "7" Then v_strAuth = "A"
                If ItemUID = "8" Then v_strAuth = "R"
                If ItemUID = "9" Then v_strAuth = "N"
                For i = 1 To mtx_c.RowCount
                    B1Assistant.Matrix.SetCellValue(mtx_c, "col_8", i, v_strAuth)
                Next
                oForm.Freeze(False)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

#End Region
    End Class
End Namespace
