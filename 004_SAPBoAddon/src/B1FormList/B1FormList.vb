' Opens a pick list over a SQL query for a field of another form and writes the rows the user
' chooses back into that form. Form_CreateListForm raises a cancellable B1ListFormEvent and loads
' the list form from an embedded .srf resource. It stores the caller's settings in the form's user
' data sources, fills grid grd_0 from the query through data table lsdt, and prepares sldt with
' the same columns. Item events on forms of that type then drive searching, row selection and
' header sorting. A confirmation (button 3, a row double-click, or a query with exactly one row)
' runs SelectedRows, which copies the picked rows into sldt and raises the event before and after
' SetSelectedValuesToItem fills the target items. Later steps read the settings back from those
' user data sources, so a setting the fill needs has to be written there when the form is created.
Imports System.IO
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SAPBoAddon.B1Assistant.Form
Imports SAPBoAddon.B1Assistant.DBDataSource
Imports SAPBoAddon.B1Assistant.UserDataSource
Imports SAPBoAddon.B1Assistant.ChooseFromList
Imports SAPBoAddon.B1Assistant.Matrix
Imports SAPBoAddon.B1Assistant.Item

Namespace B1FormList
Public Class B1FormList
    ''' <summary>
    ''' Raised twice per phase. It carries et_CreateListForm before and after the list form is
    ''' built, and et_SelectedList before and after the values are filled. A handler cancels the
    ''' before-step by setting BubbleEvent to False.
    ''' </summary>
    Public Event B1ListFormEvent(ByVal pVal As B1FormListEvents, ByRef BubbleEvent As Boolean)

    ''' <summary>
    ''' WithEvents lets SBOApp_ItemEvent receive item events for every list form this instance
    ''' opens, whichever caller created it.
    ''' </summary>
    Private WithEvents SBOApp As SAPbouiCOM.Application
    Private SBOCompany As SAPbobsCOM.Company
    Sub New(ByVal SBO_Application As SAPbouiCOM.Application, ByVal SBO_Company As SAPbobsCOM.Company)
        SBOApp = SBO_Application
        SBOCompany = SBO_Company
    End Sub
    ''' <summary>
    ''' create list form for certain field in specified form with the list form settings.
    ''' </summary>
    ''' <param name="ListFormSetting">list form settings</param>
    ''' <returns>created form</returns>
    Public Function Form_CreateListForm(ByVal ListFormSetting As B1FormListSetting) As SAPbouiCOM.Form
        ' Kept outside the Try so the Catch can close a form that was only partly set up.
        Dim oform As SAPbouiCOM.Form = Nothing
        ' The first two events raised here share this one object; the second adds the list form's
        ' UID and type.
        Dim aFormEventEvent As New B1FormListEvents
        Try
            With aFormEventEvent
                .BeforeEvent = True
                .ObjectUID = ListFormSetting.ObjectUID
                .FormType = ListFormSetting.FormType
                .FormUID = ListFormSetting.FormUID
                .ItemUID = ListFormSetting.ItemUID
                .ItemCol = ListFormSetting.ItemCol
                .ItemRow = ListFormSetting.ItemRow
                .FillSelectedField = ListFormSetting.FillSelectedField
                .FatherItemKeyColumn = ListFormSetting.ItemKeyCol
                .dbDataSource = ListFormSetting.dbDatasource
                .EventType = B1FormListEventType.et_CreateListForm
                .FillValueType = ListFormSetting.FillValueType
                Dim BubbleEvent As Boolean = True
                ' If a handler clears BubbleEvent here, no form is loaded and the function returns
                ' Nothing.
                RaiseEvent B1ListFormEvent(aFormEventEvent, BubbleEvent)

                If BubbleEvent Then
                    ' The item handler recognises list forms only by FormTypeEx
                    ' "PELVIVIO_ListForm", so the form definition loaded here has to carry that
                    ' type.
                    Dim olist_fm As Stream = Me.GetType.Assembly.GetManifestResourceStream("SAPBoAddon.PELVIVIO_ListForm.srf")
                    ' The loaded form stays hidden until the grid is filled and configured; it is
                    ' shown further down only when more than one row remains.
                    oform = B1Assistant.Form.LoadToSBOApplciation(olist_fm, "", False, -1)

                    ' These user data sources are how SelectedRows, FindStr and
                    ' SetSelectedValuesToItem later learn the settings. Those methods receive only
                    ' the list form's UID from item events. FillType holds the enum name, and
                    ' SetSelectedValuesToItem parses it back.
                    oform.DataSources.UserDataSources.Item("ObjectUID").Value = ListFormSetting.ObjectUID
                    oform.DataSources.UserDataSources.Item("FormType").Value = ListFormSetting.FormType
                    oform.DataSources.UserDataSources.Item("FormUID").Value = ListFormSetting.FormUID
                    oform.DataSources.UserDataSources.Item("ItemUID").Value = ListFormSetting.ItemUID
                    oform.DataSources.UserDataSources.Item("ItemCol").Value = ListFormSetting.ItemCol
                    oform.DataSources.UserDataSources.Item("ItemRow").Value = ListFormSetting.ItemRow
                    oform.DataSources.UserDataSources.Item("FindColumn").Value = ListFormSetting.FindField
                    oform.DataSources.UserDataSources.Item("FillField").Value = ListFormSetting.FillSelectedField
                    oform.DataSources.UserDataSources.Item("ItemKeyCol").Value = ListFormSetting.ItemKeyCol
                    oform.DataSources.UserDataSources.Item("ListSQL").Value = ListFormSetting.ListSQL
                    oform.DataSources.UserDataSources.Item("DbdsUID").Value = ListFormSetting.dbDatasource
                    oform.DataSources.UserDataSources.Item("FillType").Value = ListFormSetting.FillValueType.ToString

                    Dim omatrix As Grid = oform.Items.Item("grd_0").Specific
                    Dim oListdt As SAPbouiCOM.DataTable = oform.DataSources.DataTables.Add("lsdt")

                    ' sldt gets the same columns in the same order as lsdt. SelectedRows copies
                    ' values between the two tables by column index, which depends on that order.
                    Dim oselecteddt As SAPbouiCOM.DataTable = oform.DataSources.DataTables.Add("sldt")
                    oListdt.ExecuteQuery(ListFormSetting.ListSQL)
                    ' A single row whose columns are all empty is treated as no data and removed.
                    ' The grid then shows an empty list instead of one blank selectable row.
                    If CheckDataTableHasData(oListdt) = False Then
                        oListdt.Rows.Clear()
                    End If
                    omatrix.DataTable = oListdt
                    omatrix.SelectionMode = ListFormSetting.SelectionMode
                    omatrix.CollapseLevel = ListFormSetting.CollapseLevel
                    For intCol As Integer = 0 To oListdt.Columns.Count - 1
                        oselecteddt.Columns.Add(oListdt.Columns.Item(intCol).Name, oListdt.Columns.Item(intCol).Type, oListdt.Columns.Item(intCol).MaxLength)

                    Next

                    ' MtxColumns is read 1-based: grid column 0 takes setting item 1. A column
                    ' with no matching setting keeps its defaults because the empty Catch ignores
                    ' the failed lookup.
                    Dim aMtxColumn As B1FormListSetting.Column
                    For i As Integer = 0 To omatrix.Columns.Count - 1
                        Try
                            aMtxColumn = ListFormSetting.MtxColumns.Item(i + 1)
                            omatrix.Columns.Item(i).Editable = aMtxColumn.Enabled
                            omatrix.Columns.Item(i).TitleObject.Caption = aMtxColumn.Title
                            omatrix.Columns.Item(i).Visible = aMtxColumn.Visible
                            omatrix.Columns.Item(i).TitleObject.Sortable = aMtxColumn.Sort
                        Catch ex As Exception
                        End Try
                    Next
                    omatrix.AutoResizeColumns()

                    ' BubbleEvent is still True at this point, and its value after this second
                    ' raise is not checked again.
                    With aFormEventEvent
                        .ListFormUID = oform.UniqueID
                        .ListFormType = oform.TypeEx
                        RaiseEvent B1ListFormEvent(aFormEventEvent, BubbleEvent)
                    End With
                    ' With exactly one row, the choice is made without showing the form. Row 0 is
                    ' selected and committed through SelectedRows, which may close the form.
                    ' Nothing is therefore returned, so callers must handle a Nothing result both
                    ' here and on cancellation.
                    If oListdt.Rows.Count = 1 Then
                        omatrix.Rows.SelectedRows.Add(0)
                        SelectedRows(oform.UniqueID)
                        oform = Nothing
                    Else
                        oform.Visible = True
                    End If
                End If
                Return oform
            End With
        Catch ex As Exception
            ' Closing errors are swallowed so the original error message is the one rethrown.
            If oform IsNot Nothing Then
                Try
                    oform.Close()
                Catch
                End Try
            End If
            Throw New Exception(ex.Message & " by create pelvivio list from.")
        End Try
    End Function
    ''' <summary>
    ''' Returns True when there is more than one row, or when there are zero rows. With exactly one
    ''' row it returns True only if some column is non-empty. For example, a row of "", "" returns
    ''' False, while a row of "", "A" returns True.
    ''' </summary>
    Private Function CheckDataTableHasData(ByVal dt As SAPbouiCOM.DataTable)
        Dim hasData As Boolean = False
        If dt.Rows.Count = 1 Then
            For j As Integer = 0 To dt.Columns.Count - 1
                If dt.GetValue(j, 0).ToString <> "" Then
                    Return True
                End If
            Next
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Only after-action events on list forms are acted on. Item 6 is the search box, item 3 the
    ''' confirm button and grd_0 the list grid. Errors go to the status bar and are not rethrown to
    ''' the application.
    ''' </summary>
    Private Sub SBOApp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOApp.ItemEvent
        Try
            If pVal.BeforeAction Then
                Select Case pVal.FormTypeEx
                    Case "PELVIVIO_ListForm"

                End Select
            Else
                Select Case pVal.FormTypeEx
                    Case "PELVIVIO_ListForm"
                        ' This test has no event-type check, so any after-event on item 6 that
                        ' reports ItemChanged runs a search.
                        If pVal.ItemChanged And pVal.ItemUID = "6" Then
                            FindStr(FormUID)
                        End If
                        If pVal.ItemUID = "3" And pVal.EventType = BoEventTypes.et_ITEM_PRESSED Then
                            SelectedRows(FormUID)
                        End If

                        ' A double-click on a data row adds that row to the current selection and
                        ' commits it, so rows picked earlier with Ctrl are committed too.
                        If (pVal.ItemUID = "grd_0" And pVal.EventType = BoEventTypes.et_DOUBLE_CLICK And pVal.ActionSuccess And pVal.Row >= 0) Then
                            SetRowSelect(FormUID, pVal.ItemUID, pVal.Row)
                        End If

                        ' Row >= 0 excludes the title row. Clicks there arrive with Row -1 and are
                        ' left to the header double-click branch below.
                        If (pVal.ItemUID = "grd_0" And pVal.EventType = BoEventTypes.et_CLICK And pVal.ActionSuccess And pVal.Row >= 0) Then
                            ClickRowToSelect(FormUID, pVal)
                        End If

                        ' A double-click on the column title (Row -1) turns on that column's title
                        ' sorting.
                        If (pVal.ItemUID = "grd_0" And pVal.EventType = BoEventTypes.et_double_click And pVal.Row = -1) Then
                            GridSort(pVal.FormUID, pVal.ColUID)
                        End If
                End Select
            End If
        Catch ex As Exception
            SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
    ''' <summary>
    ''' sort matrix column 
    ''' </summary>
    ''' <param name="formUID">formUID</param>
    ''' <param name="ColUID">sort column</param>
    Private Sub GridSort(ByVal formUID As String, ByVal ColUID As String)
        Try
            Dim oform As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
            Dim omatrix As SAPbouiCOM.Grid = oform.Items.Item("grd_0").Specific
            Dim ocol As GridColumn
            ' The grid looks the column up by its UID as passed in the event.
            ocol = omatrix.Columns.Item(ColUID)
            ' Only the Sortable flag is set here; the ordering itself is left to the grid's own
            ' title sorting.
            ocol.TitleObject.Sortable = True
        Catch ex As Exception
            Throw New Exception("Sort faild.")
        End Try

    End Sub

    ''' <summary>
    ''' click to selecte row
    ''' </summary>
    ''' <param name="FormUID">list form UID</param>
    ''' <param name="pVal">row item event</param>
    Private Sub ClickRowToSelect(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Dim open_rowindex As Integer
        Dim close_rowindex As Integer
        Try
            Dim oform As SAPbouiCOM.Form
            Try
                oform = SBOApp.Forms.Item(FormUID)
            Catch ex As Exception
                ' A form that can no longer be found, for example one already closed, ends the
                ' handler quietly.
                Exit Sub
            End Try
            If oform Is Nothing Then Exit Sub
            Dim omatrix As SAPbouiCOM.Grid
            omatrix = oform.Items.Item(pVal.ItemUID).Specific
            ' Clicks in the row-header column are left to the grid's own handling.
            If pVal.ColUID <> "RowsHeader" Then
                ' In ms_Auto mode the grid's selection is rebuilt by hand to give Ctrl and Shift
                ' behaviour. In ms_Single mode each click replaces the selection with the clicked
                ' row.
                If omatrix.SelectionMode = BoMatrixSelect.ms_Auto Then
                    'deal ctrl
                    If pVal.Modifiers = BoModifiersEnum.mt_CTRL Then
                        ' Ctrl toggles the clicked row and leaves other selected rows as they are.
                        If omatrix.Rows.IsSelected(pVal.Row) Then
                            omatrix.Rows.SelectedRows.Remove(pVal.Row)
                        Else
                            omatrix.Rows.SelectedRows.Add(pVal.Row)
                        End If

                    ElseIf pVal.Modifiers = BoModifiersEnum.mt_SHIFT Then
                        ' Shift builds a range from the first and last rows in selection order.
                        ' For example, with rows 2 then 5 selected, clicking 9 gives 5..9,
                        ' clicking 1 gives 1..2, and clicking 3 gives 3..5. When nothing is
                        ' selected, only the clicked row is added.
                        If omatrix.Rows.SelectedRows.Count > 0 Then
                            open_rowindex = omatrix.Rows.SelectedRows.Item(0, BoOrderType.ot_SelectionOrder)
                            close_rowindex = omatrix.Rows.SelectedRows.Item(omatrix.Rows.SelectedRows.Count - 1, BoOrderType.ot_SelectionOrder)
                            Dim current_rowindex As Integer = pVal.Row
                            ' The current selection is cleared only after its end points have been
                            ' read.
                            omatrix.Rows.SelectedRows.Clear()

                            If current_rowindex >= close_rowindex Then
                                For i As Integer = close_rowindex To current_rowindex
                                    omatrix.Rows.SelectedRows.Add(i)
                                Next
                            ElseIf current_rowindex <= open_rowindex Then
                                For i As Integer = current_rowindex To open_rowindex
                                    omatrix.Rows.SelectedRows.Add(i)
                                Next
                            Else

                                For i As Integer = current_rowindex To close_rowindex
                                    omatrix.Rows.SelectedRows.Add(i)
                                Next
                            End If
                        Else
                            omatrix.Rows.SelectedRows.Add(pVal.Row)
                        End If
                    Else
                        ' A plain click replaces the whole selection with the clicked row.
                        omatrix.Rows.SelectedRows.Clear()
                        omatrix.Rows.SelectedRows.Add(pVal.Row)
                    End If
                ElseIf omatrix.SelectionMode = BoMatrixSelect.ms_Single Then
                    omatrix.Rows.SelectedRows.Clear()
                    omatrix.Rows.SelectedRows.Add(pVal.Row)
                End If
            End If 'RowsHeader

        Catch ex As Exception
            Throw New Exception("set row select failed." + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' set rows to selected
    ''' </summary>
    ''' <param name="FormUID">list form UID that need to listform</param>
    ''' <param name="grdUID">the listform grid UID</param>
    ''' <param name="clickRow">the selectd row index</param>
    Private Sub SetRowSelect(ByVal FormUID As String, ByVal grdUID As String, ByVal clickRow As Integer)
        Try
            Dim oform As SAPbouiCOM.Form

            Try
                oform = SBOApp.Forms.Item(FormUID)
            Catch ex As Exception
                Exit Sub
            End Try

            If oform Is Nothing Then Exit Sub
            Dim omatrix As SAPbouiCOM.Grid
            omatrix = oform.Items.Item(grdUID).Specific
            ' The row is added without clearing, so rows already selected are committed with it.
            omatrix.Rows.SelectedRows.Add(clickRow)
            SelectedRows(FormUID)
        Catch ex As Exception
            Throw New Exception("set row select failed." + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' find string changed in a string
    ''' </summary>
    ''' <param name="formUID">UID of formlist</param>
    Private Sub FindStr(ByVal formUID As String)
        Try
            Dim oform As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
            Dim omatrix As SAPbouiCOM.Grid = oform.Items.Item("grd_0").Specific
            ' Grids that do not allow selection ignore the search box.
            If omatrix.SelectionMode = BoMatrixSelect.ms_None Or omatrix.SelectionMode = BoMatrixSelect.ms_NotSupported Then
                Exit Sub
            End If
            Dim findcolumn As String
            findcolumn = GetGridFindColumn(oform, omatrix)
            Dim findcolumn_index As Integer = GetFindColumnIndex(omatrix, findcolumn)
            ' The typed text gets a trailing * and is matched with VB Like. For example, "AB"
            ' becomes "AB*", which matches "AB" and "ABC". Characters such as ? # [ in the typed
            ' text also act as Like wildcards.
            Dim findPattern As String = GetValue(oform, "6") & "*"
            ' Rows are walked in display order and each one is mapped to its data table row. The
            ' map is needed because sorting or collapsing changes the order. Matches are added to
            ' the existing selection; in single mode the loop stops at the first match.
            For i As Integer = 0 To omatrix.Rows.Count - 1
                Dim dtRow As Integer = omatrix.GetDataTableRowIndex(i)
                If dtRow >= 0 AndAlso (omatrix.DataTable.GetValue(findcolumn_index, dtRow) Like findPattern) Then
                    omatrix.Rows.SelectedRows.Add(i)
                    If omatrix.SelectionMode = BoMatrixSelect.ms_Single Then
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message & "by formlist find str.")
        End Try
    End Sub

    ''' <summary>
    ''' get listform's find column
    ''' </summary>
    ''' <param name="oform">user list form</param>
    ''' <param name="grd">listform's grid</param>
    ''' <returns>find str column UID</returns>
    Private Function GetGridFindColumn(ByVal oform As SAPbouiCOM.Form, ByVal grd As Grid)
        Try
            ' An empty FindColumn setting falls back to the grid's first column. Any error returns
            ' "", which GetFindColumnIndex then turns into index 0.
            Dim findcolumn As String = oform.DataSources.UserDataSources.Item("FindColumn").ValueEx
            If String.IsNullOrEmpty(findcolumn) = True Then
                findcolumn = grd.Columns.Item(0).UniqueID
            End If
            Return findcolumn
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' get column index
    ''' </summary>
    ''' <param name="grd">user grid</param>
    ''' <param name="findColumn">find column UID</param>
    ''' <returns>find column index</returns>
    Private Function GetFindColumnIndex(ByVal grd As Grid, ByVal findColumn As String) As Integer
        ' The column UID is compared with data table column names. An empty name, no match or an
        ' error all give index 0, so the search falls back to the first column.
        Try
            If findColumn <> "" Then
                For i As Integer = 0 To grd.DataTable.Columns.Count - 1
                    If findColumn = grd.DataTable.Columns.Item(i).Name Then
                        Return i
                    End If
                Next
            End If
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' create data source table for select rows
    ''' </summary>
    ''' <param name="formUID">list form UID</param>
    Private Sub SelectedRows(ByVal formUID As String)
        Dim aFormEventEvent As New B1FormListEvents
        Try
            Dim oform As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
            Dim omatrix As SAPbouiCOM.Grid = oform.Items.Item("grd_0").Specific
            ' Committing with nothing selected just closes the list form without raising any
            ' event.
            If omatrix.Rows.SelectedRows.Count > 0 Then
                Dim oDt As SAPbouiCOM.DataTable = omatrix.DataTable
                Dim osldt As SAPbouiCOM.DataTable = oform.DataSources.DataTables.Item("sldt")
                ' sldt is emptied first, so it holds only this commit's rows.
                osldt.Rows.Clear()
                ' Selected rows are taken in row order, not click order. Each one is mapped from
                ' grid row to data table row before its values are copied column by column into
                ' the new sldt row. A value that cannot be set is skipped and does not stop the
                ' copy.
                For i As Integer = 0 To omatrix.Rows.SelectedRows.Count - 1
                    osldt.Rows.Add(1)
                    osldt.Rows.Offset = osldt.Rows.Count - 1
                    For j As Integer = 0 To oDt.Columns.Count - 1
                        Try
                            osldt.SetValue(j, osldt.Rows.Offset, oDt.GetValue(j, omatrix.GetDataTableRowIndex(omatrix.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder))))
                        Catch ex As Exception
                        End Try
                    Next
                Next
                ' The event data is rebuilt from the form's user data sources, because this method
                ' may run long after Form_CreateListForm has returned.
                With aFormEventEvent
                    .BeforeEvent = True
                    .ObjectUID = oform.DataSources.UserDataSources.Item("ObjectUID").ValueEx
                    .FormType = oform.DataSources.UserDataSources.Item("FormType").ValueEx
                    .FormUID = oform.DataSources.UserDataSources.Item("FormUID").ValueEx
                    .ItemUID = oform.DataSources.UserDataSources.Item("ItemUID").ValueEx
                    .ItemCol = oform.DataSources.UserDataSources.Item("ItemCol").ValueEx
                    .ItemRow = oform.DataSources.UserDataSources.Item("ItemRow").ValueEx
                    .FillSelectedField = oform.DataSources.UserDataSources.Item("FillField").ValueEx
                    .FatherItemKeyColumn = oform.DataSources.UserDataSources.Item("ItemKeyCol").ValueEx
                    .dbDataSource = oform.DataSources.UserDataSources.Item("DbdsUID").ValueEx
                    .SelectedDataTable = osldt

                    .SelectedDtUID = osldt.UniqueID
                    .ListFormUID = oform.UniqueID
                    .ListFormType = oform.TypeEx
                    .EventType = B1FormListEventType.et_SelectedList
                    .FillValueType = oform.DataSources.UserDataSources.Item("FillType").ValueEx
                    Dim BubbleEvent As Boolean = True
                    RaiseEvent B1ListFormEvent(aFormEventEvent, BubbleEvent)

                    ' The fill and the after-event happen only when the before-handler left
                    ' BubbleEvent True and did not change EventType. The after-event carries
                    ' BeforeEvent False.
                    If BubbleEvent And .EventType = B1FormListEventType.et_SelectedList Then
                        SetSelectedValuesToItem(aFormEventEvent)
                        .BeforeEvent = False
                        RaiseEvent B1ListFormEvent(aFormEventEvent, BubbleEvent)
                    End If
                    ' The form stays open unless a handler set CloseForm.
                    If .CloseForm Then
                        oform.Close()
                    End If
                End With
            Else
                oform.Close()
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message & "by listform selected rows.")
        End Try
    End Sub

    ''' <summary>
    ''' set selected values to specific filled item
    ''' </summary>
    ''' <param name="pVal">selected data to filled</param>
    Private Sub SetSelectedValuesToItem(ByVal pVal As B1FormListEvents)
        Try
            ' FillValueType arrives as the enum name stored at creation and is parsed back to
            ' FL_FillValueType.
            Dim filltype As FL_FillValueType = [Enum].Parse(GetType(FL_FillValueType), pVal.FillValueType)
            Dim oform As SAPbouiCOM.Form = SBOApp.Forms.Item(pVal.FormUID)
            Dim oDt As SAPbouiCOM.DataTable = pVal.SelectedDataTable
            ' Every mode except AddonMatrix_Insert needs at least one field name to copy. Insert
            ' mode copies all columns, matched by name.
            If pVal.FillSelectedField = "" And filltype <> FL_FillValueType.AddonMatrix_Insert Then
                Throw New Exception("No be filled fields.")
            End If
            Dim ItemCols() As String
            ' ItemUID, ItemCol and FillSelectedField are comma lists paired by position. For
            ' example, ItemUID "t1,t2" with FillSelectedField "A,B" puts column A into t1 and B
            ' into t2. Except in AddonMatrix_Insert, only row 0 of the selected table is used.
            If pVal.ItemCol <> "" Then
                ItemCols = pVal.ItemCol.Split(",")
            End If
            Dim FillSelectedFields() As String = pVal.FillSelectedField.Split(",")
            Dim Items() As String = pVal.ItemUID.Split(",")
            ' The first listed item is the matrix for the matrix modes.
            Dim oItem As SAPbouiCOM.Item = oform.Items.Item(Items(0))
            Select Case filltype
                ' Each edit item gets its paired field. Items that are not edit boxes are skipped,
                ' but the index still advances, so the pairing stays positional.
                Case FL_FillValueType.B1Edit
                    For j As Integer = 0 To Items.Length - 1
                        oItem = oform.Items.Item(Items(j))
                        If oItem.Type = BoFormItemTypes.it_EDIT Then
                            Dim otxt As SAPbouiCOM.EditText = oItem.Specific
                            otxt.Value = oDt.GetValue(FillSelectedFields(j), 0)
                        End If
                    Next
                ' Each listed matrix column gets its paired field at ItemRow, through the
                ' SetCellValue helper.
                Case FL_FillValueType.B1Matrix
                    Dim ommx As SAPbouiCOM.Matrix = oItem.Specific
                    ItemCols = pVal.ItemCol.Split(",")
                    If ItemCols.Length > 0 Then
                        For i As Integer = 0 To ItemCols.Length - 1
                            SAPBoAddon.B1Assistant.Matrix.SetCellValue(ommx, ItemCols(i), pVal.ItemRow, oDt.GetValue(FillSelectedFields(i), 0))
                        Next
                    End If

                ' The value is routed by the edit box's binding. A DB-bound box is written into
                ' its DBDataSource at the current Offset, a user-data-source box into that source,
                ' and an unbound box straight into Value.
                Case FL_FillValueType.AddonEdit
                    For j As Integer = 0 To Items.Length - 1
                        oItem = oform.Items.Item(Items(j))
                        If oItem.Type = BoFormItemTypes.it_EDIT Then
                            Dim otxt As SAPbouiCOM.EditText = oItem.Specific
                            If Not otxt.DataBind.TableName = "" And Not otxt.DataBind.Alias = "" Then
                                Dim dbds As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(otxt.DataBind.TableName)
                                dbds.SetValue(otxt.DataBind.Alias, dbds.Offset, oDt.GetValue(FillSelectedFields(j), 0))
                            ElseIf otxt.DataBind.TableName = "" And Not otxt.DataBind.Alias = "" Then
                                Dim oudss As SAPbouiCOM.UserDataSource = oform.DataSources.UserDataSources.Item(otxt.DataBind.Alias)
                                oudss.ValueEx = oDt.GetValue(FillSelectedFields(j), 0)
                            Else
                                otxt.Value = oDt.GetValue(FillSelectedFields(j), 0)
                            End If
                        End If
                    Next
                ' For each column, a DB-bound value goes into the record whose key field matches
                ' the key cell at ItemRow. A column bound to a user data source is written there
                ' instead.
                Case FL_FillValueType.AddonMatrix
                    Dim ommx As SAPbouiCOM.Matrix = oItem.Specific
                    ItemCols = pVal.ItemCol.Split(",")
                    If ItemCols.Length > 0 Then
                        Dim ocol As SAPbouiCOM.Column
                        For i As Integer = 0 To ItemCols.Length - 1
                            ocol = ommx.Columns.Item(ItemCols(i))
                            If Not ocol.DataBind.Alias = "" And Not ocol.DataBind.TableName = "" Then

                                Dim dbds As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(ocol.DataBind.TableName)
                                Dim FatherItemKeyColumn As String = ommx.Columns.Item(pVal.FatherItemKeyColumn).DataBind.Alias
                                Dim ommxKeyColumnValue As String = GetCellValue(ommx, pVal.FatherItemKeyColumn, pVal.ItemRow)
                                Dim ocolBindField As String = ocol.DataBind.Alias
                                ' After the matching record is found and Offset points at it,
                                ' GetLineData copies the matrix line into the data source so other
                                ' edits on that line are kept. The field is set, and SetLineData
                                ' writes the line back to the matrix. Without the first step, the
                                ' write-back would restore stale values for the other columns.
                                For j As Integer = 0 To dbds.Size - 1
                                    If dbds.GetValue(FatherItemKeyColumn, j) = ommxKeyColumnValue Then
                                        dbds.Offset = j
                                        ommx.GetLineData(pVal.ItemRow)
                                        dbds.SetValue(ocolBindField, dbds.Offset, oDt.GetValue(FillSelectedFields(i), 0))
                                        ommx.SetLineData(pVal.ItemRow)
                                        Exit For
                                    End If
                                Next
                            ElseIf Not ocol.DataBind.Alias = "" And ocol.DataBind.TableName = "" Then
                                Dim oudss As SAPbouiCOM.UserDataSource = oform.DataSources.UserDataSources.Item(ocol.DataBind.Alias)
                                oudss.ValueEx = oDt.GetValue(FillSelectedFields(i), 0)
                            End If
                        Next
                    End If
                ' Inserts one record and one matrix row for each selected row. The key column
                ' given by ItemKeyCol must be DB-bound, otherwise nothing is inserted.
                Case FL_FillValueType.AddonMatrix_Insert
                    Dim ommx As SAPbouiCOM.Matrix = oItem.Specific
                    Dim dbds As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(pVal.dbDataSource)
                    Dim ocol As SAPbouiCOM.Column = ommx.Columns.Item(pVal.FatherItemKeyColumn)
                    If Not ocol.DataBind.Alias = "" And Not ocol.DataBind.TableName = "" Then
                        Dim FatherItemKeyColumn As String = ommx.Columns.Item(pVal.FatherItemKeyColumn).DataBind.Alias
                        For i As Integer = 0 To oDt.Rows.Count - 1
                            ' AddNewRecordTo is given the key column's alias and an empty value.
                            ' The selected values are then written at the data source's current
                            ' Offset.
                            AddNewRecordTo(dbds, 1, FatherItemKeyColumn, "")
                            ' Columns are copied by name into the same-named data source fields. A
                            ' column with no such field is skipped by the empty Catch.
                            For j As Integer = 0 To oDt.Columns.Count - 1
                                Try
                                    dbds.SetValue(oDt.Columns.Item(j).Name, dbds.Offset, oDt.GetValue(j, i))
                                Catch ex As Exception

                                End Try
                            Next
                            ommx.AddRow(1, -1)
                        Next
                    End If

            End Select
        Catch ex As Exception
            Throw New Exception(ex.Message & "by set selected list values.")
        End Try
    End Sub

    ''' <summary>
    ''' create datatable
    ''' </summary>
    ''' <param name="dt">ask datatable's class</param>
    ''' <returns> .net datatable class</returns>
    Private Function CreateDataTable(ByVal dt As SAPbouiCOM.DataTable) As System.Data.DataTable
        ' Builds a .NET DataTable with one column per column of dt, typed through DataType, and
        ' copies every cell as its string form.
        Dim oDt As New System.Data.DataTable
        Dim oDc As System.Data.DataColumn
        Dim oDr As System.Data.DataRow
        Dim roundInt, rowint, colint As Integer
        roundInt = dt.Rows.Count - 1
        colint = dt.Columns.Count - 1
        Try
            For j As Integer = 0 To dt.Columns.Count - 1
                oDc = New System.Data.DataColumn
                oDc.ColumnName = dt.Columns.Item(j).Name.ToString
                oDc.DataType = DataType(dt.Columns.Item(j).Type.ToString)
                oDt.Columns.Add(oDc)
            Next

            For rowint = 0 To roundInt
                oDr = oDt.NewRow
                dt.Rows.Offset = dt.Rows.Count - 1
                For colint = 0 To dt.Columns.Count - 1
                    oDr(colint) = dt.GetValue(colint, rowint).ToString
                    dt.Columns.Item(0)
                Next
                oDt.Rows.Add(oDr)
            Next
            Return oDt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Maps the type name of a DataTable column to a .NET type. Alphanumeric, text and undefined
    ''' become String, date becomes DateTime, float becomes Decimal and integer becomes Int32.
    ''' </summary>
    Private Function DataType(ByVal DataTypeName As String) As Type
        Try
            Select Case DataTypeName
                Case "ft_AlphaNumeric"
                    Return Type.GetType("System.String")
                Case "ft_Date"
                    Return Type.GetType("System.DateTime")
                Case "ft_Float"
                    Return Type.GetType("System.Decimal")
                Case "ft_Integer"
                    Return Type.GetType("System.Int32")
                Case "ft_NotDefined"
                    Return Type.GetType("System.String")
                Case "ft_Text"
                    Return Type.GetType("System.String")
                Case Else
                    Return Type.GetType("")
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
End Namespace
