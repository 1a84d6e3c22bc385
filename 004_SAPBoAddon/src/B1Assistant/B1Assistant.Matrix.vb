' Shared helpers for SAP Business One UI API matrices that add, delete, read, write, reorder and
' load rows while keeping each matrix in step with its bound DBDataSource. Many routines first
' push screen edits into the data source, either with FlushToDataSource or with GetLineData after
' setting dbds.Offset, then change records and redraw with LoadFromDataSource. Others clear the
' matrix and, for each chosen record, set dbds.Offset to it and call AddRow. Matrix rows and
' data-source records are paired by comparing a key column's cell text with a key field's value,
' because matrix rows count from 1, offsets count from 0, and the two orders need not match. The
' static constructor fills the shared SBOApp and SBOCompany once, and several routines switch a
' form from OK mode to Update mode after changing its rows.
Imports System.IO
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Text
Imports System.Runtime.InteropServices

Namespace B1Assistant
''' <summary>
''' Every member is Shared, so callers use the class without an instance, and the first such use
''' runs the static constructor.
''' </summary>
Public Class Matrix
    ''' <summary>
    ''' The UI application handle that every UID-based overload uses to find forms and that the
    ''' status-bar messages go through.
    ''' </summary>
    Public Shared SBOApp As SAPbouiCOM.Application
    Public Shared SBOCompany As SAPbobsCOM.Company

    ''' <summary>
    ''' Runs once, before the first shared member is used. If either connection object is Nothing it
    ''' throws, and .NET then reports a TypeInitializationException on this and every later use of
    ''' the class.
    ''' </summary>
    Shared Sub New()
        If B1Connections.CreateInstance().SBOApp Is Nothing Then Throw New Exception("Sbo Application Object is not initialized.")
        If B1Connections.CreateInstance().SBOCompany Is Nothing Then Throw New Exception("Sbo Company Object is not initialized.")
        ' Each check and each assignment calls CreateInstance again. The fields keep the
        ' references returned at this moment, so objects that B1Connections holds later are not
        ' picked up here.
        SBOApp = B1Connections.CreateInstance().SBOApp
        SBOCompany = B1Connections.CreateInstance().SBOCompany
    End Sub

    ''' <summary>
    ''' Adds an empty row to the matrix only, without touching any data source. It then clicks the
    ''' FocusColumn cell of the new last row, where RowCount equals the new row number, so that cell
    ''' becomes active.
    ''' </summary>
    Public Shared Sub AddDbdsOffsetRecord(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix, ByVal FocusColumn As Integer)
        Try
            mtx.AddRow()
            mtx.Columns.Item(FocusColumn).Cells.Item(mtx.RowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' Only OK mode is switched to Update. Add, Update and the other modes are left as they
            ' are.
            If oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Adds a data-source record with a computed LineId, shows it as a new matrix row and marks the
    ''' form changed. Errors go to the status bar and are not thrown, so callers get no exception
    ''' when the add fails.
    ''' </summary>
    Public Shared Sub AddDbdsOffsetRecord(ByVal formUID As String, ByVal dsUID As String, ByVal mtxUID As String, ByVal StepValue As Integer, ByVal FocusColumn As Integer)
        Try
            Dim mtx As SAPbouiCOM.Matrix
            Dim dbds As SAPbouiCOM.DBDataSource
            Dim oform As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
            ''查询模式或浏览模式下不处理
            If oform.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Or oform.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then Exit Sub

            dbds = oform.DataSources.DBDataSources.Item(dsUID)
            mtx = oform.Items.Item(mtxUID).Specific
            ' Pending cell edits are flushed into dbds first, because the LoadFromDataSource call
            ' below redraws every row from dbds.
            mtx.FlushToDataSource()

            ''为了LineId递增调整START DBDS.Insertrecord要在dbds自动生成的前提下操作.
            If dbds.Size = 0 Then
                dbds.InsertRecord(dbds.Size)
            Else
                ' A new record is inserted only when the last record already has a LineId, so a
                ' trailing record with a blank LineId is reused and repeated calls do not stack
                ' blank records. Example: with Size 3 and record 2's LineId "3", record 3 is
                ' inserted; if record 2's LineId is "", nothing is inserted and record 2 gets the
                ' new LineId.
                If Not dbds.GetValue("LineId", dbds.Size - 1).ToString = "" Then
                    dbds.InsertRecord(dbds.Size)
                End If
            End If
            ' The last record (offset Size - 1) gets the value that DBDataSource.GetNextLineId
            ' computes from dbds and StepValue. The value is turned into text because SetValue is
            ' given a string.
            dbds.SetValue("LineId", dbds.Size - 1, CType(DBDataSource.GetNextLineId(dbds, StepValue), String))
            ''为了LineId递增调整END

            ''自动带入对象类型
            Try
                ' Filling the Object field is best effort. Any exception from the helper or from
                ' SetValue, for example when the table has no such field, is swallowed so the row
                ' is still added.
                dbds.SetValue("Object", dbds.Size - 1, CType(DBDataSource.GetObjectType(oform), String))
            Catch ex As Exception
            End Try

            ' AddRow inserts one row at position RowCount + 1, after the last row.
            ' LoadFromDataSource then redraws all rows from dbds, so the new row shows the LineId
            ' and Object just set.
            mtx.AddRow(1, mtx.RowCount + 1)
            mtx.LoadFromDataSource()
            ' The Then branch is empty on purpose: Add, Edit and Update modes are kept, and any
            ' other mode that got this far, such as OK, becomes Update.
            If oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oform.Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE Or oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
            Else
                oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End If
        Catch ex As Exception
            SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the 1-based numbers of selected rows from 1 to RowCount. With ALLRow False the loop
    ''' stops at the first selected row, so the list holds at most one entry. When no row is
    ''' selected it returns Nothing instead of an empty list, so callers must test for Nothing.
    ''' </summary>
    Public Shared Function GetSelectedRow(ByVal mtx As SAPbouiCOM.Matrix, Optional ByVal ALLRow As Boolean = False) As System.Collections.ArrayList
        Dim SelectedRow As Integer
        Try
            Dim Lines As New System.Collections.ArrayList
            For SelectedRow = 1 To mtx.RowCount
                If mtx.IsRowSelected(SelectedRow) Then
                    Lines.Add(SelectedRow)
                    If Not ALLRow Then Exit For
                End If
            Next
            If Lines.Count <> 0 Then
                Return Lines
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes every selected matrix row, and for each one the first data-source record whose
    ''' dbdsField text equals that row's mtxField cell text. It returns the deleted key texts in
    ''' deletion order. The mtxField cells are read as EditText, so that column must be an edit
    ''' column.
    ''' </summary>
    Public Shared Function DeleteSelectedRow(ByVal formUID As String, ByVal dbdsUID As String, ByVal dbdsField As String, ByVal mtxUID As String, ByVal mtxField As String) As Object()
        Dim R As Integer
        Dim oCell As SAPbouiCOM.EditText
        Dim oList As New List(Of String)
        R = 1
        Try
            Dim R2 As Integer
            Dim Value As Object
            Dim oform As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
            Dim dbds As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(dbdsUID)
            Dim mtx As SAPbouiCOM.Matrix = oform.Items.Item(mtxUID).Specific
            ' VisualRowCount is read again on every pass because DeleteRow shrinks it.
            While R <= mtx.VisualRowCount
                If mtx.IsRowSelected(R) Then
                    oCell = mtx.Columns.Item(mtxField).Cells.Item(R).Specific
                    Value = oCell.Value
                    For R2 = 0 To dbds.Size - 1
                        If dbds.GetValue(dbdsField, R2).ToString = Value Then
                            ' Only the first matching record is removed, because Exit For ends the
                            ' search, so later records with the same key stay.
                            dbds.RemoveRecord(R2)
                            R2 = R2 - 1
                            Exit For
                        End If
                    Next
                    mtx.DeleteRow(R)
                    oList.Add(Value)
                    ' R is moved back so that the row which slid into position R is checked too.
                    ' Example: with rows 2 and 3 selected, row 2 is deleted, the old row 3 becomes
                    ' row 2, R goes 2→1→2, and that row is deleted next.
                    R = R - 1
                End If
                R = R + 1
            End While
            If oform.Mode = BoFormMode.fm_OK_MODE Then
                oform.Mode = BoFormMode.fm_UPDATE_MODE
            End If
            Return oList.ToArray
        Catch ex As Exception
            ' Rows and records removed before a failure stay removed. Only the message of the
            ' original error is carried into the new exception.
            Throw New Exception("faild deleted matrix selected row." & ex.Message)
        End Try
    End Function
    'set matrix delete select row of Matrix and dbdatasource record return deleted record keyfield column value;
    Public Shared Function DeleteRowAndDbdsLine(ByVal oform As SAPbouiCOM.Form, ByVal dbdsUID As String, ByVal dbdsField As String, ByVal mtxUID As String, ByVal mtxField As String, ByVal mtxRow As Integer, Optional ByVal ChangeMode As Boolean = True) As Object
        ' Single-row form: it removes matrix row mtxRow and the first record whose dbdsField
        ' equals that row's mtxField text, and returns that text. For a row outside 1..RowCount it
        ' returns the Integer -1 and changes nothing, so the Object result holds either a String
        ' or an Integer. ChangeMode False leaves the form mode alone.
        Dim oCell As SAPbouiCOM.EditText
        Dim R As Integer
        R = 1
        Try
            Dim R2 As Integer
            Dim Value As Object
            Dim dbds As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(dbdsUID)
            Dim mtx As SAPbouiCOM.Matrix = oform.Items.Item(mtxUID).Specific
            If mtx.RowCount >= mtxRow And mtxRow > 0 Then
                ' The key cell is read as EditText, so mtxField must be an edit column.
                oCell = mtx.Columns.Item(mtxField).Cells.Item(mtxRow).Specific
                Value = oCell.Value
                For R2 = 0 To dbds.Size - 1
                    If dbds.GetValue(dbdsField, R2).ToString = Value Then
                        dbds.RemoveRecord(R2)
                        R2 = R2 - 1
                        Exit For
                    End If
                Next
                mtx.DeleteRow(mtxRow)
                If ChangeMode And oform.Mode = BoFormMode.fm_OK_MODE Then
                    oform.Mode = BoFormMode.fm_UPDATE_MODE
                End If
                Return Value
            Else
                Return -1
            End If
        Catch ex As Exception
            Throw New Exception("faild deleted matrix selected row." & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the same Value into column ColUID on every row from 1 to RowCount through the matrix
    ''' SetCellValue overload, so its type rules apply: Y checks a check box, and combos are matched
    ''' by value. The first row that fails stops the loop, and rows already written keep the new
    ''' value.
    ''' </summary>
    Public Shared Sub SetLinesValue(ByVal mtx As SAPbouiCOM.Matrix, ByVal ColUID As String, ByVal Value As Object)
        Dim R As Integer
        Try
            For R = 1 To mtx.RowCount
                B1Assistant.Matrix.SetCellValue(mtx, ColUID, R, Value)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''删除选择行
    Public Shared Sub DeleteSelectedRow(ByVal FormUID As String, ByVal MtxUID As String)
        ' Deletes the selected rows from the matrix only, then renumbers the fixed column UID
        ' col_f as 1, 2, 3… in the current visible order, and flushes so the renumbered values are
        ' written to the bound data source.
        Dim oform As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim R2, R As Integer
        Try
            oform = SBOApp.Forms.Item(FormUID)
            oMatrix = oform.Items.Item(MtxUID).Specific
            ' Pending cell edits are flushed before any row is removed.
            oMatrix.FlushToDataSource()
            R = 1
            ' The same step-back-after-delete loop as the other DeleteSelectedRow overload, so
            ' rows next to each other that are both selected are each deleted.
            While R <= oMatrix.VisualRowCount
                If oMatrix.IsRowSelected(R) Then
                    oMatrix.DeleteRow(R)
                    R = R - 1
                End If
                R = R + 1
            End While
            ' Example: five rows with rows 2 and 4 deleted leave three rows, whose col_f cells
            ' become 1, 2 and 3. If the matrix has no col_f column, or its type is not handled by
            ' SetCellValue, this throws.
            For R2 = 1 To oMatrix.VisualRowCount
                B1Assistant.Matrix.SetCellValue(oMatrix, "col_f", R2, R2)
            Next
            oMatrix.FlushToDataSource()
            If oform.Mode = BoFormMode.fm_OK_MODE Then
                oform.Mode = BoFormMode.fm_UPDATE_MODE
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''当设置矩值是产生CHOOSE或EXE事件,以及矩阵edit值产生CHOOSE或exe事件
    Public Shared Sub SetCellValue(ByVal mtx As SAPbouiCOM.Matrix, ByVal mtxColumn As String, ByVal Row As Integer, ByVal Value As Object)
        ' Picks how to write by the column type. A check box is checked only for the string Y and
        ' any other value unchecks it; edit and linked-button cells get Value.ToString; a combo
        ' selects the valid value whose value equals Value; a picture cell's Picture property is
        ' set to Value. Every other column type throws.
        Dim jobCol As SAPbouiCOM.Column
        Dim eitCol As SAPbouiCOM.EditText
        Dim cboCol As SAPbouiCOM.ComboBox
        Dim ichCol As SAPbouiCOM.CheckBox
        Dim IcpCol As SAPbouiCOM.PictureBox
        Try
            jobCol = mtx.Columns.Item(mtxColumn)
            Select Case jobCol.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    ichCol = jobCol.Cells.Item(Row).Specific
                    If Value = "Y" Then
                        ichCol.Checked = True
                    Else
                        ichCol.Checked = False
                    End If
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON
                    eitCol = jobCol.Cells.Item(Row).Specific
                    eitCol.Value = Value.ToString
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    cboCol = jobCol.Cells.Item(Row).Specific
                    ' Select fails if Value is not one of the combo's valid values, and that error
                    ' is rethrown.
                    cboCol.Select(Value, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Case SAPbouiCOM.BoFormItemTypes.it_PICTURE
                    IcpCol = jobCol.Cells.Item(Row).Specific
                    IcpCol.Picture = Value
                Case Else
                    Throw New Exception("faild set values.")
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''当设置矩值是产生CHOOSE或EXE事件,以及矩阵edit值产生CHOOSE或exe事件.
    Public Shared Sub SetCellValue(ByVal FormUID As String, ByVal oMtx As String, ByVal mtxColumn As String, ByVal Row As Integer, ByVal Value As Object)
        ' Looks up the form and matrix by UID, then writes like the matrix overload. Here only
        ' check box, edit and combo columns are handled, so linked-button and picture columns
        ' throw, and an edit cell is given Value without ToString.
        Dim oform As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix
        Dim jobCol As SAPbouiCOM.Column
        Dim eitCol As SAPbouiCOM.EditText
        Dim cboCol As SAPbouiCOM.ComboBox
        Dim ichCol As SAPbouiCOM.CheckBox
        Try
            oform = SBOApp.Forms.Item(FormUID)
            mtx = oform.Items.Item(oMtx).Specific
            jobCol = mtx.Columns.Item(mtxColumn)
            Select Case jobCol.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    ichCol = jobCol.Cells.Item(Row).Specific
                    If Value = "Y" Then
                        ichCol.Checked = True
                    Else
                        ichCol.Checked = False
                    End If
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                    eitCol = jobCol.Cells.Item(Row).Specific
                    eitCol.Value = Value
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    cboCol = jobCol.Cells.Item(Row).Specific
                    cboCol.Select(Value, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Case Else
                    Throw New Exception("faild set values.")
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''当设置矩值是产生CHOOSE或EXE事件,以及矩阵edit值产生CHOOSE或exe事件.
    Public Shared Sub SetCellValue(ByVal FormUID As String, ByVal oMtx As String, ByVal mtxColumn As String, ByVal Row As Integer, ByVal Value As Object, ByVal rstType As SAPbouiCOM.BoSearchKey)
        ' Same as the UID overload above, but it also accepts linked-button columns and lets the
        ' caller pick the combo search key, for example psk_ByDescription to match the shown text
        ' or psk_Index to match the position.
        Dim oform As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix
        Dim jobCol As SAPbouiCOM.Column
        Dim eitCol As SAPbouiCOM.EditText
        Dim cboCol As SAPbouiCOM.ComboBox
        Dim ichCol As SAPbouiCOM.CheckBox
        Try
            oform = SBOApp.Forms.Item(FormUID)
            mtx = oform.Items.Item(oMtx).Specific
            jobCol = mtx.Columns.Item(mtxColumn)
            Select Case jobCol.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    ichCol = jobCol.Cells.Item(Row).Specific
                    If Value = "Y" Then
                        ichCol.Checked = True
                    Else
                        ichCol.Checked = False
                    End If
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON
                    eitCol = jobCol.Cells.Item(Row).Specific
                    eitCol.Value = Value
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    cboCol = jobCol.Cells.Item(Row).Specific
                    cboCol.Select(Value, rstType)
                Case Else
                    Throw New Exception("faild set values.")
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    '''dbds设值;
    ''' </summary>
    ''' <param name="FormUID"></param>
    ''' <param name="oMtx"></param>
    ''' <param name="DBdbds"></param>
    ''' <param name="Fields"></param>
    ''' <param name="row">dbds sn</param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetCellValue(ByVal FormUID As String, ByVal oMtx As String, ByVal DBdbds As String, ByVal Fields As String, ByVal row As Integer, ByVal Value As Object)
        ' Writes to the data source, not to the cell, and then redraws the whole matrix from it.
        Dim oform As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix

        Dim dbds As SAPbouiCOM.DBDataSource

        Try
            oform = SBOApp.Forms.Item(FormUID)
            mtx = oform.Items.Item(oMtx).Specific
            dbds = oform.DataSources.DBDataSources.Item(DBdbds)
            ' row is treated as a 1-based matrix row and turned into offset row - 1. Example: row
            ' 1 writes offset 0. The LoadFromDataSource call after it replaces every row on screen
            ' with data-source values, so cell edits on other rows that were not flushed are no
            ' longer shown.
            dbds.SetValue(Fields, row - 1, Value)
            mtx.LoadFromDataSource()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''行颜色变化提示START
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="FormUID">formuid</param>
    ''' <param name="oMtxUID">matrix ui id</param>
    ''' <param name="StatusColumn">Row Status matrix column uid</param>
    ''' <param name="Row">Row No.</param>
    ''' <param name="RowStatus">No set bubbleevent row status value array</param>
    ''' <param name="BubbleEvent">event bubble accept :false no bubble event,true bubbleevent</param>
    ''' <remarks></remarks>
    Public Shared Sub SetRowEnabled(ByVal FormUID As String, ByVal oMtxUID As String, ByVal StatusColumn As String, ByVal Row As Integer, ByVal RowStatus() As String, ByRef BubbleEvent As Boolean)
        ' Meant to be called from an event handler to stop editing of rows in certain states. It
        ' reads the StatusColumn cell of Row and sets BubbleEvent to False when that text equals
        ' any entry of RowStatus. It never sets BubbleEvent to True, so a False already set by the
        ' caller stays, and a Row outside 1..RowCount leaves it unchanged.
        Dim oform As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix
        Dim jobStatus As String
        Dim jobValue As String
        Try
            oform = SBOApp.Forms.Item(FormUID)
            mtx = oform.Items.Item(oMtxUID).Specific
            ''according to the current row status assignment bubbleevent.
            If Row < 1 Then Exit Sub
            If Row > mtx.RowCount Then Exit Sub
            ' GetCellValue returns Nothing for unsupported column types. Under VB string equality
            ' Nothing equals "", so such a cell matches an empty entry in RowStatus.
            jobStatus = B1Assistant.Matrix.GetCellValue(mtx, StatusColumn, Row)
            For Each jobValue In RowStatus
                If jobStatus = jobValue Then
                    BubbleEvent = False
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Variant for a caller that already holds the row's status text. BubbleEvent becomes False
    ''' when Status equals any RowStatus entry and is otherwise left as it was; an unknown FormUID
    ''' makes Forms.Item fail, and that error is rethrown.
    ''' </summary>
    Public Shared Sub SetRowEnabled(ByVal FormUID As String, ByVal Status As String, ByVal Row As Integer, ByVal RowStatus() As String, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        Dim jobStatus As String
        Try
            oform = SBOApp.Forms.Item(FormUID)
            ''according to the current row status assignment bubbleevent.
            For Each jobStatus In RowStatus
                If Status = jobStatus Then
                    BubbleEvent = False
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''行颜色变化提示END

    Public Shared Sub CellAddValue(ByVal mtx As SAPbouiCOM.Matrix, ByVal mtxColumn As String, ByVal Row As Integer, ByVal Value As Object, ByVal Add As Boolean)
        ' Edit columns only. When Value and the cell's current text both parse as Decimal, under
        ' the current culture, their sum is written back; otherwise Value's text is appended to
        ' the cell. Example: cell "2.5" with Value 1 becomes "3.5", and cell "ab" with Value 1
        ' becomes "ab1". Any other column type throws.
        Dim jobCol As SAPbouiCOM.Column
        Dim eitCol As SAPbouiCOM.EditText
        Dim jobdecimal, enddecimal As Decimal
        Try
            jobCol = mtx.Columns.Item(mtxColumn)
            Select Case jobCol.Type
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                    eitCol = jobCol.Cells.Item(Row).Specific
                    If Decimal.TryParse(Value, jobdecimal) Then
                        If Decimal.TryParse(eitCol.Value, enddecimal) Then
                            eitCol.Value = Decimal.Add(jobdecimal, enddecimal)
                        Else
                            eitCol.Value = eitCol.Value & Value.ToString
                        End If
                    Else
                        eitCol.Value = eitCol.Value & Value.ToString
                    End If
                Case Else
                    Throw New Exception("faild item type not support.")
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 获取矩阵列值;20120721
    ''' </summary>
    ''' <param name="mtx"></param>
    ''' <param name="mtxColumn"></param>
    ''' <param name="Row"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCellValue(ByVal mtx As SAPbouiCOM.Matrix, ByVal mtxColumn As String, ByVal Row As Integer) As Object
        Dim jobCol As SAPbouiCOM.Column
        Dim eitCol As SAPbouiCOM.EditText
        Dim cboCol As SAPbouiCOM.ComboBox
        Dim ichCol As SAPbouiCOM.CheckBox
        Dim IcpCol As SAPbouiCOM.IPictureBox
        Dim RtnValue As Object
        Try
            ' A Row outside 1..RowCount returns Nothing before the column is touched. Callers that
            ' call ToString on the result therefore need a valid row and a supported column type.
            If mtx.RowCount < Row Or Row <= 0 Then
                Return Nothing
            End If
            jobCol = mtx.Columns.Item(mtxColumn)
            Select Case jobCol.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    ' Check boxes are reported as Y or N, matching what SetCellValue takes for
                    ' this type.
                    ichCol = jobCol.Cells.Item(Row).Specific
                    If ichCol.Checked = True Then
                        Return "Y"
                    Else
                        Return "N"
                    End If
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON
                    eitCol = jobCol.Cells.Item(Row).Specific
                    Return eitCol.Value
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    cboCol = jobCol.Cells.Item(Row).Specific
                    Try
                        ' Selected is Nothing when no entry is chosen, and that case yields "".
                        ' The Catch returns Nothing if reading the selection throws.
                        RtnValue = If(cboCol.Selected Is Nothing, "", cboCol.Selected.Value)
                        Return RtnValue
                    Catch ex As Exception
                        Return Nothing  ''取消抛错,如未选择默认""
                    End Try
                Case SAPbouiCOM.BoFormItemTypes.it_PICTURE
                    IcpCol = jobCol.Cells.Item(Row).Specific
                    Return IcpCol.Picture
                Case Else
                    Return Nothing ''不处理
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Overload without the row-range check: an out-of-range Row reaches Cells.Item, and its error
    ''' is rethrown. With rtnDefVal True, an empty edit cell whose picker is the calculator or none
    ''' returns the Integer 0 instead of "", so numeric callers get a number; other picker types,
    ''' such as a date picker, still return "".
    ''' </summary>
    Public Shared Function GetCellValue(ByVal mtx As SAPbouiCOM.Matrix, ByVal mtxColumn As String, ByVal Row As Integer, ByVal rtnDefVal As Boolean) As Object
        Dim jobCol As SAPbouiCOM.Column
        Dim eitCol As SAPbouiCOM.EditText
        Dim cboCol As SAPbouiCOM.ComboBox
        Dim ichCol As SAPbouiCOM.CheckBox
        Dim IcpCol As SAPbouiCOM.IPictureBox
        Dim RtnValue As Object
        Try
            jobCol = mtx.Columns.Item(mtxColumn)
            Select Case jobCol.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    ichCol = jobCol.Cells.Item(Row).Specific
                    If ichCol.Checked = True Then
                        Return "Y"
                    Else
                        Return "N"
                    End If
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_LINKED_BUTTON
                    eitCol = jobCol.Cells.Item(Row).Specific
                    If rtnDefVal = True Then
                        Select Case eitCol.PickerType
                            Case SAPbouiCOM.BoPickerType.pt_Calc
                                If eitCol.Value = "" Then Return 0
                                Return eitCol.Value
                            Case SAPbouiCOM.BoPickerType.pt_None
                                If eitCol.Value = "" Then Return 0
                                Return eitCol.Value
                            Case Else
                                Return eitCol.Value
                        End Select
                    Else
                        Return eitCol.Value
                    End If
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    cboCol = jobCol.Cells.Item(Row).Specific
                    Try
                        ' With nothing selected, Selected is Nothing, so reading .Value throws and
                        ' the Catch returns Nothing. This differs from the other overload, which
                        ' returns "" in that case.
                        RtnValue = cboCol.Selected.Value
                        Return RtnValue
                    Catch ex As Exception
                        Return Nothing  ''取消抛错
                    End Try
                Case SAPbouiCOM.BoFormItemTypes.it_PICTURE
                    IcpCol = jobCol.Cells.Item(Row).Specific
                    Return IcpCol.Picture
                Case Else
                    Return Nothing ''不处理
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''update matrix key column is the serial row number
    Public Shared Sub UpdateColumnSerialNumber(ByVal formUID As String, ByVal dsUID As String, ByVal MtxUID As String, Optional ByVal KeyField As String = "LineId")
        ' After flushing screen edits, it sets KeyField on every record to offset + 1 and redraws
        ' the matrix. Example: three records get 1, 2 and 3 in offset order, whatever values they
        ' held before. Nothing happens unless the matrix has at least two rows.
        Dim dbds As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oform As SAPbouiCOM.Form
        Dim i As Integer
        Try
            oform = SBOApp.Forms.Item(formUID)
            dbds = oform.DataSources.DBDataSources.Item(dsUID)
            oMatrix = oform.Items.Item(MtxUID).Specific
            If oMatrix.RowCount > 1 Then ''默认添加空行需要过滤
                oMatrix.FlushToDataSource()
                For i = 0 To dbds.Size - 1
                    dbds.SetValue(KeyField, i, i + 1)
                Next i
                oMatrix.LoadFromDataSource()
            End If
        Catch ex As Exception
            Throw New Exception("faild update matrix key column serialnumber." & ex.Message)
        End Try
    End Sub

    ''当按Up_Arrow，Down_Arrow时,以当前行往上往下移动.
    Public Shared Sub KeyDownMoveActiveCell(ByVal pVal As SAPbouiCOM.ItemEvent)
        Dim oform As SAPbouiCOM.Form
        Dim otm As SAPbouiCOM.Item
        Dim oMatrix As SAPbouiCOM.Matrix
        Try
            ' Handles an item key-down event. When the event's item is a matrix, it clicks the
            ' same column one row up or down, so the active cell follows the arrow key. At the
            ' first row or the last visible row the key does nothing, and other keys are ignored.
            oform = SBOApp.Forms.Item(pVal.FormUID)
            otm = oform.Items.Item(pVal.ItemUID)
            If otm.Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                oMatrix = otm.Specific
                Select Case pVal.CharPressed
                    ''Up_Arrow
                    Case 38
                        ''当控制行大于1,当前活动单元往上移动一行.
                        If pVal.Row > 1 Then
                            ' Clicking the cell moves focus, so the normal click events for that
                            ' cell fire as if the user had clicked it.
                            oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        End If
                    Case 40 ''Down_Arrow
                        ''当最后行小于矩导行数,当前活动单元往下移动一行.
                        If pVal.Row < oMatrix.VisualRowCount Then
                            oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        End If
                End Select
            End If
        Catch ex As Exception
            Throw New Exception("faild move matrix active cell." & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 以dbds keyfield值比对matrix keycol值,找到并返回matrix curRowId at dbds index value.
    ''' </summary>
    ''' <param name="mtx"></param>
    ''' <param name="Row"></param>
    ''' <param name="KeyCol"></param>
    ''' <param name="dbds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetdbDsOffset(ByVal mtx As SAPbouiCOM.Matrix, ByVal Row As Integer, ByVal KeyCol As Object, ByVal dbds As SAPbouiCOM.DBDataSource) As Integer
        Dim value As String
        Dim i2 As Integer
        Dim offset As String
        Dim FieldIndex As Object
        Try
            ' Both the column and dbds must point at the same table, otherwise field names could
            ' be looked up in the wrong source. A mismatch throws at once.
            If Not mtx.Columns.Item(KeyCol).DataBind.TableName = dbds.TableName Then
                Throw New Exception("matrix bind table not the dbds table.")
            End If
            ' Returns the 0-based offset of the first record whose key field, found through the
            ' column's bound alias, equals the cell text at Row.
            value = GetCellValue(mtx, KeyCol, Row)
            FieldIndex = DBDataSource.GetFieldIndexByFieldName(dbds, mtx.Columns.Item(KeyCol).DataBind.Alias)
            For i2 = 0 To dbds.Size - 1
                ''比对key col值
                offset = dbds.GetValue(FieldIndex, i2).TrimEnd
                If offset = value Then
                    Return i2
                End If
            Next i2
            Throw New Exception("not found offset.")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 匹配matrix key col值与dbdatasource的key field,判断matrix行;
    ''' </summary>
    ''' <param name="omtx"></param>
    ''' <param name="KeyCol">key Column:get the value by Column, (start with 1)</param>
    ''' <param name="dbds">current used datasource</param>
    ''' <returns>Matrix row index</returns>
    ''' <remarks>this key col and key field both is the same one </remarks>
    Public Shared Function GetMatrixRow(ByVal omtx As SAPbouiCOM.Matrix, ByVal dbds As SAPbouiCOM.DBDataSource, ByVal KeyCol As String) As Integer
        ' The opposite of GetdbDsOffset: it takes the record at dbds.Offset and finds the matrix
        ' row that shows it. It uses the same-table check before doing anything else.
        If omtx.Columns.Item(KeyCol).DataBind.TableName <> dbds.TableName Then
            Throw New Exception("matrix bind table not the dbds table.")
        End If
        ' Returns 0 for an empty source or an Offset past the end, and -1 when no row matches, so
        ' callers must treat both 0 and -1 as not found.
        If dbds.Size = 0 Then Return 0
        If dbds.Offset >= dbds.Size Then Return 0
        Dim curKeyValue As String
        Dim rowkeyValue As String = String.Empty
        ' The record's value is read through the column's bound alias and compared untrimmed,
        ' while each cell value is trimmed at both ends.
        curKeyValue = dbds.GetValue(omtx.Columns.Item(KeyCol).DataBind.Alias, dbds.Offset)
        For Row As Integer = 1 To omtx.RowCount
            rowkeyValue = GetCellValue(omtx, KeyCol, Row).ToString.Trim
            If curKeyValue.Equals(rowkeyValue) Then
                Return Row
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' 按ItemEvent类型行更新时,保存成功后,处理的是FormMode为OK模式时,只有在更新时会实现自动新增加点.ByKeyFiled.ByVal ColsRight as boolean:true查全部列不能为空,否则新增行,false只检查一列有值新增行;
    ''' </summary>
    ''' <param name="oform"></param>
    ''' <param name="mtx"></param>
    ''' <param name="KeyCols">检查当前行值不能为空的列,至少要有一列指定,以End Control;</param>
    ''' <param name="CurRow"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddNewLineForKeyFiledOK(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix, ByVal KeyCols() As String, ByVal CurRow As Integer, ByVal ColsRight As Boolean)
        Dim MtxColName As String
        Dim oCell As SAPbouiCOM.EditText
        Dim oCellValue As String
        Dim NewLine As Boolean
        Dim dbds As SAPbouiCOM.DBDataSource
        Dim vColl As New Collection
        Dim DsTableName As String
        Try
            ' Acts only when CurRow is the last visible row. Otherwise nothing is added.
            If mtx.VisualRowCount = CurRow Then
                For Each MtxColName In KeyCols
                    ' Each key cell is read as EditText, so every column in KeyCols must be an
                    ' edit column.
                    oCell = mtx.Columns.Item(MtxColName).Cells.Item(CurRow).Specific
                    oCellValue = oCell.Value
                    DsTableName = mtx.Columns.Item(MtxColName).DataBind.TableName
                    ''起始DbdsCollection
                    If vColl.Contains(DsTableName) = False Then
                        vColl.Add(DsTableName, DsTableName)
                    End If
                    ' With ColsRight False the first non-empty cell decides True; with ColsRight
                    ' True the first empty cell decides False. With an empty KeyCols array NewLine
                    ' stays False and nothing is added.
                    If Not ColsRight Then
                        If oCellValue <> "" Then
                            NewLine = True
                            Exit For
                        Else
                            NewLine = False
                        End If
                    Else ''这里忽略CurRow,当所有都有值时,才新增行
                        If oCellValue = "" Then
                            NewLine = False
                            Exit For
                        Else
                            NewLine = True
                        End If
                    End If
                Next
                If NewLine Then
                    ''新增dbds行
                    For Each DsTableName In vColl
                        dbds = oform.DataSources.DBDataSources.Item(DsTableName)
                        ' Each distinct table gets a blank record at its end, and Offset is moved
                        ' onto it before the matrix row is added.
                        dbds.InsertRecord(dbds.Size)
                        dbds.Offset = dbds.Size - 1
                    Next
                    ''新增mtx行
                    mtx.AddRow(1)
                End If
            End If
        Catch ex As Exception
            Throw New Exception("faild add matrix new line." & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 自动添加新行,要求在模式变更事件添加新行,UPDATE,ADD模式均可.20121219 alter the function for lineid visorder auto add
    ''' </summary>
    ''' <param name="oform">当前表单</param>
    ''' <param name="mtxUID">添加行的矩阵</param>
    ''' <param name="KeyCol">检查关键字段不为空，则添加新行</param>
    ''' <param name="TableName">数据源表单的表名，自动生成行位置字段</param>
    ''' <param name="CurRow">检测添加新行的起始行,自动所有行,CurRow = -1  </param>
    ''' <param name="LineId">标识列</param>
    ''' <param name="VisOrder">标识位置字段</param>
    ''' <returns>返回新增后的矩阵行数,未添加返回-1</returns>
    ''' <remarks></remarks>
    Public Shared Function AutoAddNewLine(ByVal oform As SAPbouiCOM.Form, ByVal mtxUID As String, ByVal KeyCol As String, ByVal TableName As String, ByVal CurRow As Integer, Optional ByVal LineId As String = "LineId", Optional ByVal VisOrder As String = "VisOrder", Optional ByVal ChangeFormMode As Boolean = True, Optional ByVal CheckPrimaryCol As String = Nothing) As Integer
        Dim dbds As SAPbouiCOM.DBDataSource
        Dim SvalueCell As String = ""
        Dim mtx As SAPbouiCOM.Matrix
        Dim OffsetRow, mtxCurRow As Integer
        OffsetRow = -1 : mtxCurRow = -1
        Dim vDbds As New Collection
        Try
            ' Returns the new VisualRowCount after adding one record, through
            ' DBDataSource.AddNewRecordTo with the LineId and VisOrder field names, and one matrix
            ' row. It returns -1 when nothing was added or when mtxUID is not a matrix.
            If oform.Items.Item(mtxUID).Type = BoFormItemTypes.it_MATRIX Then
                mtx = oform.Items.Item(mtxUID).Specific
                ' CurRow -1 means the current last row. Example: a matrix with 4 rows checks row
                ' 4, and an empty matrix gives CurRow 0, which always adds a first row.
                If CurRow = -1 Then CurRow = mtx.VisualRowCount
                ''增加默认新行,把矩阵为空状态默认新增一行
                If CurRow = 0 Then
                    dbds = oform.DataSources.DBDataSources.Item(TableName)
                    OffsetRow = DBDataSource.AddNewRecordTo(dbds, 1, LineId, VisOrder)
                    mtx.AddRow(1)
                    mtxCurRow = mtx.VisualRowCount
                    ''非查询模式,更新FORM MODE UPDATE
                    If ChangeFormMode And oform.Mode = BoFormMode.fm_OK_MODE Then
                        oform.Mode = BoFormMode.fm_UPDATE_MODE
                    End If
                Else
                    ''当前行是最后当前行增加新行.
                    If mtx.VisualRowCount = CurRow Then
                        ''检查最后行的值是否为空,不为空则添加新行.
                        If Not String.IsNullOrEmpty(KeyCol) Then
                            ' For CurRow above 0 a row is added only when CurRow is the last
                            ' visible row. Because And binds tighter than Or, the test below
                            ' means: KeyCol is set and its cell is non-empty, or KeyCol is empty.
                            SvalueCell = GetCellValue(mtx, KeyCol, CurRow)
                        End If
                        ''指定KeyCol的值不为空,或没有设置KeyCol值的都添加新行
                        If (Not String.IsNullOrEmpty(KeyCol)) And (SvalueCell.ToString <> "") Or String.IsNullOrEmpty(KeyCol) Then
                            dbds = oform.DataSources.DBDataSources.Item(TableName)
                            ' This compares as strings, so both Nothing and "" skip the check.
                            ' When it applies, a blank CheckPrimaryCol cell in the last row stops
                            ' the add, and the method returns -1.
                            If CheckPrimaryCol <> Nothing Then
                                If String.IsNullOrEmpty(GetCellValue(mtx, CheckPrimaryCol, mtx.VisualRowCount).ToString().Trim()) Then
                                    Return mtxCurRow
                                End If
                            End If
                            OffsetRow = DBDataSource.AddNewRecordTo(dbds, 1, LineId, VisOrder)
                            mtx.AddRow(1)
                            mtxCurRow = mtx.VisualRowCount
                            If ChangeFormMode And oform.Mode = BoFormMode.fm_OK_MODE Then
                                oform.Mode = BoFormMode.fm_UPDATE_MODE
                            End If
                        End If
                    End If
                End If
            End If
            Return mtxCurRow
        Catch ex As Exception
            Throw New Exception("faild add matrix new line." & vbCrLf & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' update matrix data to DBDateSource,mtxkeycol binding column lineid equals dbdskeyfield.
    ''' </summary>
    ''' <param name="formUID"></param>
    ''' <param name="mtxUID"></param>
    ''' <param name="dbdsUID"></param>
    ''' <param name="mtxKeyCol">Binding with dbdsKeyField lineid column </param>
    ''' <param name="dbdsKeyField">Binding with mtxKeyCol matrix sn</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateDataTodbDataSource(ByVal formUID As String, ByVal mtxUID As String, ByVal dbdsUID As String, ByVal mtxKeyCol As String, ByVal dbdsKeyField As String)
        Dim oform As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix
        Dim Row As Integer
        Dim dbds As SAPbouiCOM.DBDataSource

        Dim MKeyRow As Integer '' Matrix KeyCol Value current row
        Dim DKeyRow As Integer '' DBDS KeyField value current offset
        Dim idxKey As Integer
        Dim vList As New ArrayList

        Try
            ' Copies each visible row back into its matching record. For each row it reads the
            ' mtxKeyCol cell, finds a record whose right-trimmed dbdsKeyField equals it, sets
            ' dbds.Offset there and calls GetLineData to pull that row's bound cells into the
            ' record. Rows with no matching record are skipped.
            oform = SBOApp.Forms.Item(formUID)
            mtx = oform.Items.Item(mtxUID).Specific
            dbds = oform.DataSources.DBDataSources.Item(dbdsUID)
            Row = mtx.VisualRowCount
            ' The start, per-row and done messages on the status bar appear only when there are
            ' more than 20 visible rows.
            If Row > 20 Then
                SBOApp.StatusBar.SetText("saving data to {0}.".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning)
            End If
            ' vList holds the offsets not yet matched. Each matched offset is removed, so two rows
            ' with the same key fill two different records instead of overwriting one.
            For idxKey = 0 To dbds.Size - 1
                vList.Add(idxKey)
            Next

            For MKeyRow = 1 To mtx.VisualRowCount
                ' The cell is read with late binding (.value), so the key column's Specific must
                ' have a Value property, as an edit text does.
                Dim jbMatrixLineId As String = mtx.Columns.Item(mtxKeyCol).Cells.Item(MKeyRow).Specific.value
                For idxKey = 0 To vList.Count - 1
                    DKeyRow = vList(idxKey)
                    If jbMatrixLineId = dbds.GetValue(dbdsKeyField, DKeyRow).TrimEnd Then
                        dbds.Offset = DKeyRow
                        mtx.GetLineData(MKeyRow)
                        ' Exit For right after RemoveAt stops the loop from reading the shortened
                        ' list. Example: with keys 1,2,3 at offsets 0–2 and rows showing 3 then 1,
                        ' row 1 takes offset 2 (vList becomes 0,1), row 2 takes offset 0 (vList
                        ' becomes 1), and offset 1 is left untouched.
                        vList.RemoveAt(idxKey)
                        Exit For
                    End If
                Next
                If Row > 20 Then
                    SBOApp.StatusBar.SetText("saving data to {0}.{1}/{2}".Replace("{0}", dbds.TableName).Replace("{1}", MKeyRow).Replace("{2}", Row), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning)
                End If
            Next
            If Row > 20 Then
                SBOApp.StatusBar.SetText("done saving data to {0}".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
            End If
        Catch ex As Exception
            Throw New Exception("faild udpate matrix data to dbdatasource." & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' 删除矩阵中PrimaryCol关键字段匹配dbdsKeyField字段的无值行;
    ''' </summary>
    ''' <param name="oform"></param>
    ''' <param name="mtxUID"></param>
    ''' <param name="PrimaryCol"></param>
    ''' <param name="dbdsUID"></param>
    ''' <param name="dbdsKeyField"></param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveNoValueLines(ByVal oform As SAPbouiCOM.Form, ByVal mtxUID As String, ByVal PrimaryCol As String, ByVal CheckValueCol As String, ByVal dbdsUID As String, ByVal dbdsKeyField As String)
        Dim mtx As SAPbouiCOM.Matrix
        Dim i, i2 As Integer
        Dim dbds As SAPbouiCOM.DBDataSource
        Dim PrimaryVal As String
        Dim LineValue As String
        Dim vList As New ArrayList
        Try
            mtx = oform.Items.Item(mtxUID).Specific
            dbds = oform.DataSources.DBDataSources.Item(dbdsUID)
            ' Rows are visited from the bottom up, so deleting a row does not shift the rows still
            ' to be visited. Example: with rows 1..3 and row 2 blank, row 3 is saved, row 2 is
            ' deleted with its record, and row 1 is saved at its unchanged position.
            For i = mtx.RowCount To 1 Step -1
                PrimaryVal = GetCellValue(mtx, PrimaryCol, i)
                LineValue = GetCellValue(mtx, CheckValueCol, i).ToString
                ' A row whose CheckValueCol cell is empty loses its matrix row and the last record
                ' (searching from the end) whose trimmed key equals the row's PrimaryCol value.
                ' Any other row is written into its matching record.
                If LineValue = "" Then
                    For i2 = dbds.Size - 1 To 0 Step -1
                        ''比对key col值
                        If dbds.GetValue(dbdsKeyField, i2).TrimEnd = PrimaryVal Then
                            dbds.RemoveRecord(i2)
                            Exit For
                        End If
                    Next i2
                    mtx.DeleteRow(i)
                Else
                    For i2 = dbds.Size - 1 To 0 Step -1
                        ''比对key col值
                        If dbds.GetValue(dbdsKeyField, i2).TrimEnd = PrimaryVal Then
                            dbds.Offset = i2
                            mtx.GetLineData(i)
                            Exit For
                        End If
                    Next i2
                End If
            Next i
        Catch ex As Exception
            Throw New Exception("faild udpate matrix data to dbdatasource." & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' update matrix data to DBDateSource,mtxkeycol binding column lineid equals dbdskeyfield.
    ''' </summary>
    ''' <param name="mtxKeyCol">Binding with dbdsKeyField lineid column </param>
    ''' <param name="dbdsKeyField">Binding with mtxKeyCol matrix sn</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateDataTodbDataSource(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix, ByVal dbds As SAPbouiCOM.DBDataSource, ByVal mtxKeyCol As String, ByVal dbdsKeyField As String, Optional ByVal CheckPrimaryCol As String = Nothing)
        Dim Row As Integer

        Dim MKeyRow As Integer '' Matrix KeyCol Value current row
        Dim DKeyRow As Integer '' DBDS KeyField value current offset
        Dim idxKey As Integer
        Dim MtxKeyColVal As String
        Dim vList As New ArrayList
        Dim vSelected As SAPbouiCOM.ValidValue
        Try
            ' Same pairing as the UID overload, but the key is taken from a combo's selected value
            ' ("" when none is selected) or from an edit cell. Any other column type leaves the
            ' key as "", which matches only records whose trimmed key field is empty.
            Row = mtx.VisualRowCount
            If Row > 20 Then
                SBOApp.StatusBar.SetText("saving data to {0}.".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning)
            End If
            For idxKey = 0 To dbds.Size - 1
                vList.Add(idxKey)
            Next

            For MKeyRow = 1 To mtx.VisualRowCount
                MtxKeyColVal = ""
                Select Case mtx.Columns.Item(mtxKeyCol).Type
                    Case BoFormItemTypes.it_COMBO_BOX
                        vSelected = TryCast(mtx.Columns.Item(mtxKeyCol).Cells.Item(MKeyRow).Specific, SAPbouiCOM.ComboBox).Selected
                        MtxKeyColVal = If(vSelected Is Nothing, "", vSelected.Value)
                    Case BoFormItemTypes.it_EDIT
                        MtxKeyColVal = TryCast(mtx.Columns.Item(mtxKeyCol).Cells.Item(MKeyRow).Specific, SAPbouiCOM.EditText).Value
                End Select

                For idxKey = 0 To vList.Count - 1
                    DKeyRow = vList(idxKey)
                    If MtxKeyColVal = dbds.GetValue(dbdsKeyField, DKeyRow).TrimEnd Then
                        dbds.Offset = DKeyRow
                        ' CheckPrimaryCol <> Nothing is False for both Nothing and "", so the
                        ' blank-row check runs only when a real column UID is given. With the
                        ' check on, a matched record whose CheckPrimaryCol cell is blank is
                        ' removed instead of saved.
                        If CheckPrimaryCol <> Nothing Then
                            If String.IsNullOrEmpty(GetCellValue(mtx, CheckPrimaryCol, MKeyRow).ToString().Trim()) Then
                                dbds.RemoveRecord(DKeyRow)
                                vList.RemoveAt(vList.Count - 1)
                                Exit For
                            End If
                        End If
                        mtx.GetLineData(MKeyRow)
                        vList.RemoveAt(idxKey)
                        Exit For
                    End If
                Next
                If Row > 20 Then
                    SBOApp.StatusBar.SetText("saving data to {0}.{1}/{2}".Replace("{0}", dbds.TableName).Replace("{1}", MKeyRow).Replace("{2}", Row), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning)
                End If
            Next
            If Row > 20 Then
                SBOApp.StatusBar.SetText("done saving data to {0}".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
            End If
        Catch ex As Exception
            Throw New Exception("faild udpate matrix data to dbdatasource." & ex.Message)
        End Try
    End Sub
    ''按Order by 排序将 matrix数据更新到dbdatasource
    Public Shared Sub UpdateDataTodbDataSourceEx(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix, ByVal dbds As SAPbouiCOM.DBDataSource, ByVal mtxKeyCol As String, ByVal dbdsKeyField As String)
        Dim EndOffset As Integer = 0
        Dim mtxKeyVal As String
        Dim idx, odx As Integer
        Try
            ' Relies on the matrix showing records in offset order. Each row's search starts at
            ' the offset the previous row matched, so pairing is one forward pass. The key column
            ' is read as EditText, and both sides are trimmed.
            For idx = 1 To mtx.VisualRowCount
                mtxKeyVal = TryCast(mtx.Columns.Item(mtxKeyCol).Cells.Item(idx).Specific, SAPbouiCOM.EditText).Value.Trim
                For odx = EndOffset To dbds.Size - 1
                    If mtxKeyVal = dbds.GetValue(dbdsKeyField, odx).Trim Then
                        dbds.Offset = odx
                        ' EndOffset keeps the matched offset, not the one after it. Example: with
                        ' keys 1,2,3 in both, row 1 finds offset 0, row 2 searches from 0 and
                        ' finds 1, and row 3 searches from 1 and finds 2. A row whose key sits at
                        ' an offset before EndOffset is not found and is skipped.
                        EndOffset = odx
                        mtx.GetLineData(idx)
                        Exit For
                    End If
                Next
            Next
            EndOffset = 0
        Catch ex As Exception
            Throw New Exception("faild udpate matrix data to dbdatasource." & ex.Message)
        End Try
    End Sub

    ''往上,往下移动选择行.
    Public Shared Function MoveUpOrDownOfSelectedRowBydbds(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix, ByVal dbds As SAPbouiCOM.DBDataSource, ByVal keyCol As String, ByVal keyField As String, ByVal posField As String, ByVal Move As saDirection) As MoveMatrixRowResult
        Dim jbRow As Integer
        Dim SLineId As Integer
        Dim SourceKeyId As Object
        Dim DestinKeyId As Object
        Dim result As New MoveMatrixRowResult

        ' For the first selected row it swaps the posField values of that row's record and of its
        ' neighbour's record (the row above for Up, the row below for Down), then redraws the
        ' matrix. Records keep their offsets; only the two position values trade places. With no
        ' row selected nothing is swapped and the empty result is returned.
        Try
            ' Screen edits are saved into dbds first, because the LoadFromDataSource at the end
            ' redraws the matrix from dbds.
            UpdateDataTodbDataSource(oform, mtx, dbds, keyCol, keyField)
            ''往上移动
            If Move = saDirection.Up Then
                For jbRow = 1 To mtx.VisualRowCount
                    If mtx.IsRowSelected(jbRow) Then
                        ' The first row cannot move up, and in the Down branch the last row cannot
                        ' move down. Both cases throw, and the error is wrapped by the outer
                        ' Catch.
                        If jbRow = 1 Then
                            Throw New Exception("the first row can't move up.")
                        End If
                        ''起始行行号
                        SourceKeyId = GetCellValue(mtx, keyCol, jbRow)
                        ''目标行行号
                        DestinKeyId = GetCellValue(mtx, keyCol, jbRow - 1)
                        result = New MoveMatrixRowResult
                        ''根据KeyField获取dbds对应行号
                        For SLineId = 0 To dbds.Size - 1
                            If dbds.GetValue(keyField, SLineId).TrimEnd = SourceKeyId Then
                                result.sLineId = SLineId
                            End If
                            If dbds.GetValue(keyField, SLineId).TrimEnd = DestinKeyId Then
                                result.dLineId = SLineId
                            End If
                            If result.CanGo Then Exit For
                        Next
                        If Not result.CanGo Then
                            Throw New Exception("can't not found row.")
                        End If
                        ''交换行位置
                        Dim sjPos As Object
                        ' sjPos holds the source position while it is overwritten, making this a
                        ' three-step swap. Example: when row 3 moves up, the records shown in rows
                        ' 3 and 2 with positions 3 and 2 end up with positions 2 and 3.
                        sjPos = dbds.GetValue(posField, result.sLineId)
                        dbds.SetValue(posField, result.sLineId, dbds.GetValue(posField, result.dLineId))
                        dbds.SetValue(posField, result.dLineId, sjPos)
                        Exit For
                    End If
                Next
            ElseIf Move = saDirection.Down Then  ''往下移动
                For jbRow = 1 To mtx.VisualRowCount
                    If mtx.IsRowSelected(jbRow) Then
                        If jbRow = mtx.VisualRowCount Then
                            Throw New Exception("the last row can't move down.")
                        End If
                        ''起始行行偏移量
                        SourceKeyId = GetCellValue(mtx, keyCol, jbRow)
                        ''目标行偏移量
                        DestinKeyId = GetCellValue(mtx, keyCol, jbRow + 1)
                        For SLineId = 0 To dbds.Size - 1
                            If dbds.GetValue(keyField, SLineId).TrimEnd = SourceKeyId Then
                                result.sLineId = SLineId
                            End If
                            If dbds.GetValue(keyField, SLineId).TrimEnd = DestinKeyId Then
                                result.dLineId = SLineId
                            End If
                            If result.CanGo Then Exit For
                        Next
                        If Not result.CanGo Then
                            Throw New Exception("can't not found row.")
                        End If

                        ''交换行位置
                        Dim sjPos As Object
                        sjPos = dbds.GetValue(posField, result.sLineId)
                        dbds.SetValue(posField, result.sLineId, dbds.GetValue(posField, result.dLineId))
                        dbds.SetValue(posField, result.dLineId, sjPos)
                        Exit For
                    End If
                Next
            End If
            mtx.LoadFromDataSource()
            Return result
        Catch ex As Exception
            Throw New Exception("faild move matrix seleced row." & ex.Message)
        End Try
    End Function

    ''' <summary>
    '''Sort ByValue load matrix
    ''' </summary>
    ''' <param name="oform"></param>
    ''' <param name="mtx"></param>
    ''' <param name="dbds"></param>
    ''' <param name="sortFields"></param>
    ''' <remarks></remarks>
    Public Shared Sub LoadMatrixRowByValueSort(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix, ByVal dbds As SAPbouiCOM.DBDataSource, ByVal sortFields() As SortField)
        Dim vDataView As System.Data.DataView
        Dim drv As System.Data.DataRowView
        Try
            SBOApp.StatusBar.SetText("start loading {0} data.".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Long, BoStatusBarMessageType.smt_Warning)
            ' Rebuilds the matrix in sorted order without moving any data-source record. The first
            ' column of each DataView row is used as a record offset, and for each one Offset is
            ' set and a single matrix row is added.
            vDataView = DBDataSource.SortFieldValues(dbds, sortFields)
            ' Clear empties the matrix only; the data source keeps all its records.
            mtx.Clear()
            For Each drv In vDataView
                dbds.Offset = drv(0)
                mtx.AddRow(1)
            Next
            SBOApp.StatusBar.SetText("finish load {0} data.".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
        Catch ex As Exception
            Throw New Exception("faild load dbdatasource data." & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Load matrix row by keyfield.if value is emptystring then load all data
    ''' </summary>
    ''' <param name="oform"></param>
    ''' <param name="mtxUID"></param>
    ''' <param name="dbdsUID"></param>
    ''' <param name="dbdsKeyField"></param> 
    '''<param name="Value"></param>
    ''' <remarks></remarks>
    Public Shared Sub LoadMatrixRowByValue(ByVal oform As SAPbouiCOM.Form, ByVal mtxUID As String, ByVal dbdsUID As String, ByVal dbdsKeyField As String, ByVal Value As String)
        Dim mtx As SAPbouiCOM.Matrix
        Dim dbds As SAPbouiCOM.DBDataSource
        Dim idx As Integer
        Try
            mtx = oform.Items.Item(mtxUID).Specific
            dbds = oform.DataSources.DBDataSources.Item(dbdsUID)
            ' Shows only the records whose right-trimmed dbdsKeyField equals the right-trimmed
            ' Value. An empty or Nothing Value shows every record through LoadFromDataSource
            ' instead.
            mtx.Clear()
            If String.IsNullOrEmpty(Value) Then
                mtx.LoadFromDataSource()
            Else
                For idx = 0 To dbds.Size - 1
                    dbds.Offset = idx
                    ' Example: Value "A " matches a field reading "A". After the loop, dbds.Offset
                    ' is left on the last record whatever matched.
                    If dbds.GetValue(dbdsKeyField, dbds.Offset).TrimEnd = Value.TrimEnd Then
                        mtx.AddRow(1)
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception("faild load dbdatasource data." & ex.Message)
        End Try
    End Sub

    ''按排序加filter load matrix data
    Public Shared Sub LoadMatrixRowByValueSort(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix, ByVal dbds As SAPbouiCOM.DBDataSource, ByVal sortFields() As SortField, ByVal filter As SortFilter)
        Dim vDataView As System.Data.DataView
        Dim drv As System.Data.DataRowView
        Try
            SBOApp.StatusBar.SetText("start loading {0} data.".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Long, BoStatusBarMessageType.smt_Warning)
            ' Same sorted load as the overload above, plus a filter. A record gets a matrix row
            ' only when its right-trimmed filterField equals filter.filterValue exactly as given.
            vDataView = DBDataSource.SortFieldValues(dbds, sortFields)
            mtx.Clear()
            For Each drv In vDataView
                dbds.Offset = drv(0)
                If dbds.GetValue(filter.filterField, dbds.Offset).TrimEnd = filter.filterValue Then
                    mtx.AddRow(1)
                End If
            Next
            SBOApp.StatusBar.SetText("finish load {0} data.".Replace("{0}", dbds.TableName), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
        Catch ex As Exception
            Throw New Exception("faild load dbdatasource data." & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' check exists offset values.
    ''' </summary>
    ''' <param name="oform"></param>
    ''' <param name="mtx"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckExistsData(ByVal oform As SAPbouiCOM.Form, ByVal mtx As SAPbouiCOM.Matrix) As Boolean
        Try
            ' True only in Add mode with at least one visible row. Every other mode returns False,
            ' however many rows there are.
            If (oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                If (mtx.VisualRowCount > 0) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Imports a tab-separated text file decoded as UTF-16 (Encoding.Unicode). The first line names
    ''' the data-source fields, and each line from the third on becomes one record, added through
    ''' DBDataSource.AddNewRecordTo with DbdsFieldName, plus one matrix row. The form is frozen
    ''' while loading and unfrozen on both success and failure.
    ''' </summary>
    Public Shared Sub LoadFileDataIn(ByVal formUID As String, ByVal dsUID As String, ByVal mtxUID As String, ByVal FileName As String, ByVal Clear As Boolean, Optional ByVal DbdsFieldName As String = "LineId")
        Dim dbds As SAPbouiCOM.DBDataSource
        Dim stm As StreamReader
        Dim DateBuffer() As String
        Dim DataLineNo As Integer
        Dim CulNum As Integer
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oform As SAPbouiCOM.Form
        Dim FieldsName(), FieldsValue() As String
        Dim strBuffer As String
        oform = SBOApp.Forms.Item(formUID)
        Try
            ''当行错误或下一行没有数据时结束循环
            oform.Freeze(True)
            dbds = oform.DataSources.DBDataSources.Item(dsUID)
            If Clear Then
                ' With Clear True every existing record is removed before the import.
                dbds.Clear()
            End If
            oMatrix = oform.Items.Item(mtxUID).Specific
            stm = New StreamReader(FileName, System.Text.Encoding.Unicode)
            SBOApp.StatusBar.SetText("构建文件头信息。", BoMessageTime.bmt_Long, BoStatusBarMessageType.smt_Warning)
            ' An empty file makes ReadLine return Nothing, so Split throws, and the outer Catch
            ' unfreezes the form and rethrows.
            strBuffer = stm.ReadLine
            ''fields name
            FieldsName = strBuffer.Split(Chr(9))
            If FieldsName.Length < 1 Then
                Throw New Exception("文件头信息不正确。")
            End If

            ' The second line is read before the loop, so data rows start at the third line of the
            ' file.
            strBuffer = stm.ReadLine
            FieldsValue = strBuffer.Split(Chr(9))
            SBOApp.StatusBar.SetText("数据读取中...", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning)
            strBuffer = stm.ReadLine
            While strBuffer IsNot Nothing
                Try
                    DataLineNo = DataLineNo + 1
                    SBOApp.StatusBar.SetText(String.Format("正在处理第{0}条数据.", DataLineNo), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning)
                    ''DateBuffer读取的每行文本数据 
                    DateBuffer = strBuffer.Split(Chr(9))
                    ''增加一条空矩阵行.同时添加dbds记录.
                    DBDataSource.AddNewRecordTo(oform, dbds, 1, DbdsFieldName)
                    ''csv每行数据
                    For CulNum = 0 To FieldsName.Length - 1
                        Try
                            ' Values go to fields by column position, into the record at
                            ' dbds.Offset after AddNewRecordTo. A line shorter than the header, or
                            ' a field name the source does not have, throws here and is swallowed
                            ' for that field only.
                            dbds.SetValue(FieldsName(CulNum), dbds.Offset, DateBuffer(CulNum))
                        Catch ex As Exception

                        End Try
                    Next
                    strBuffer = stm.ReadLine
                Catch ex As Exception
                    ' Any other failure on a line becomes a generic data-area error, and the outer
                    ' Catch wraps that error again.
                    Throw New Exception("文件数据区错误。")
                End Try
                ''添加空矩阵行.
                oMatrix.AddRow(1)
            End While
            stm.Close()
            If oform.Mode = BoFormMode.fm_OK_MODE Then
                oform.Mode = BoFormMode.fm_UPDATE_MODE
            End If
            SBOApp.StatusBar.SetText("数据读取完成{0}导入。".Replace("{0}", DataLineNo.ToString), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
            oform.Freeze(False)
        Catch ex As Exception
            ' Unfreezing here, as well as on the success path, keeps the form redrawing after a
            ' failed import.
            oform.Freeze(False)
            Throw New Exception("读取文件失败。错误：" & ex.Message)
        Finally
            ' Finally closes the reader again when an exception skipped the earlier Close. Calling
            ' Close twice on a StreamReader is harmless.
            If stm IsNot Nothing Then stm.Close()
            stm = Nothing
        End Try
    End Sub

    ''select all rows, clear or inverse the selection of the matrix
    Public Shared Sub CheckColumnSelectedButton(ByVal formUID As String, ByVal mtxUID As String, ByVal SelectedType As SelectedType, ByVal ColUID_Selected As String)
        Dim oSelectedCol As SAPbouiCOM.CheckBox
        Dim RowIndex As Integer
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oform As SAPbouiCOM.Form
        Try
            oform = SBOApp.Forms.Item(formUID)
            oMatrix = oform.Items.Item(mtxUID).Specific
            ' Sets the check box in ColUID_Selected on every visible row: st_ALL checks all of
            ' them, st_Clear unchecks all of them, and st_Inverse flips each one. Cells are
            ' written only when their state changes. Each cell is read as CheckBox, so the column
            ' must be a check-box column.
            For RowIndex = 1 To oMatrix.VisualRowCount
                oSelectedCol = oMatrix.Columns.Item(ColUID_Selected).Cells.Item(RowIndex).Specific
                If SelectedType = SelectedType.st_ALL Then
                    If oSelectedCol.Checked = False Then
                        oSelectedCol.Checked = True
                    End If
                ElseIf SelectedType = SelectedType.st_Clear Then
                    If oSelectedCol.Checked = True Then
                        oSelectedCol.Checked = False
                    End If
                ElseIf SelectedType = SelectedType.st_Inverse Then
                    If oSelectedCol.Checked = False Then
                        oSelectedCol.Checked = True
                    Else
                        oSelectedCol.Checked = False
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure is replaced by a fixed message, and the original error text is dropped.
            Throw New Exception("selected date faild.")
        End Try

    End Sub

End Class
End Namespace
