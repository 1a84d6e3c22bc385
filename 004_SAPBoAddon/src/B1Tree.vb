' Drives a SAP Business One matrix as an indented tree. Each row carries a key, a father key, a
' level, type and description columns, and an icon column whose text marks the node as closed,
' open or leaf. Rows are written through form user data sources named after the columns, which are
' loaded with GetLineData and stored with SetLineData. Item and menu events from the wrapped
' B1Form that target this matrix become B1TreeEvent objects (node click, expand, collapse, row
' selected, menu click) and are raised as B1TreeEvent. Collapsing removes descendant rows here,
' while expanding only raises an event, so the subscriber must insert the child rows.
Imports SAPbouiCOM
Imports SAPBoAddon.B1AddonBase

'SAP中的xml中的树状节点
Public Class B1Tree : Implements IB1Tree

    ''' <summary>
    ''' These are icon-column texts: COLLAPSE marks a closed node with children, COLLAPSE_OPEN an
    ''' expanded one, and the empty text a leaf. getRowStatus and getRowStatuePicture translate
    ''' between these texts and RowStatus.
    ''' </summary>
    Dim _Pic_COLLAPSE As String = "COLLAPSE"
    Dim _Pic_COLLAPSE_OPEN As String = "COLLAPSE_OPEN"
    Dim _Pic_NoChilds As String = ""

    ''' <summary>
    ''' These are column UIDs. The udsCol_ properties also use them as user data source UIDs, so the
    ''' form needs sources with exactly these names bound to the columns.
    ''' </summary>
    Dim _Col_Key As String = "col_key"
    Dim _Col_Icon As String = "col_icon"
    Dim _Col_Show As String = "col_show"
    Dim _Col_Father As String = "col_father"
    Dim _Col_Level As String = "col_level"
    Dim _Col_Type As String = "col_type"
    Dim _Col_TypeShow As String = "col_tpshow"
    Dim _Col_Descrp As String = "col_descrp"

    ''' <summary>
    ''' An after ITEM_PRESSED on this column raises RowSelected.
    ''' </summary>
    Dim _Col_f As String = "col_f"
    ''' <summary>
    ''' A full-width space is used to indent col_show, repeated once for each level above 1.
    ''' </summary>
    Dim _LevelChar As String = "　"

    Dim _TreeSelectedRow As Integer = 0
    ''' <summary>
    ''' Declared WithEvents so that this form's frm_ItemEvent and frm_MenuEvent are handled below.
    ''' Every form access goes through CurrentForm at call time.
    ''' </summary>
    WithEvents myB1Form As B1Form

    Private ReadOnly Property myCurrentForm As SAPbouiCOM.Form
        Get
            Return myB1Form.CurrentForm
        End Get
    End Property

    ''' <summary>
    ''' Only the form wrapper and the matrix UID are stored; nothing is read from the form until an
    ''' event or property access.
    ''' </summary>
    Public Sub New(B1Form As B1Form, TreeUID As String)
        MyBase.New()
        myB1Form = B1Form
        _TreeUID = TreeUID
    End Sub


    Private _TreeUID As String
    Public ReadOnly Property TreeUID As String
        Get
            Return _TreeUID
        End Get
    End Property
    ''' <summary>
    ''' 同时使用的DataBind栏位
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Col_First As String
        Get
            Return _Col_f
        End Get
    End Property

    ''' <summary>
    ''' Fails if the form has no user data source with this UID; the same holds for every udsCol_
    ''' property below.
    ''' </summary>
    Public ReadOnly Property udsCol_First As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_First)
        End Get
    End Property
    Public ReadOnly Property Col_Descrp As String
        Get
            Return _Col_Descrp
        End Get
    End Property

    Public ReadOnly Property udsCol_Descrp As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_Descrp)
        End Get
    End Property

    Public ReadOnly Property Col_TypeShow As String
        Get
            Return _Col_TypeShow
        End Get
    End Property
    Public ReadOnly Property udsCol_TypeShow As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_TypeShow)
        End Get
    End Property

    Public ReadOnly Property Col_Type As String
        Get
            Return _Col_Type
        End Get
    End Property
    Public ReadOnly Property udsCol_Type As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_Type)
        End Get
    End Property
    Public ReadOnly Property Col_Key As String
        Get
            Return _Col_Key
        End Get
    End Property
    Public ReadOnly Property udsCol_Key As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_Key)
        End Get
    End Property

    Public ReadOnly Property Col_Icon As String
        Get
            Return _Col_Icon
        End Get
    End Property

    Public ReadOnly Property udsCol_Icon As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_Icon)
        End Get
    End Property

    Public ReadOnly Property Col_Show As String
        Get
            Return _Col_Show
        End Get
    End Property

    Public ReadOnly Property udsCol_Show As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_Show)
        End Get
    End Property

    Public ReadOnly Property Col_Father As String
        Get
            Return _Col_Father
        End Get
    End Property

    Public ReadOnly Property udsCol_Father As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_Father)
        End Get
    End Property
    Public ReadOnly Property Col_Level As String
        Get
            Return _Col_Level
        End Get
    End Property

    Public ReadOnly Property udsCol_Level As UserDataSource
        Get
            Return myB1Form.CurrentForm.DataSources.UserDataSources.Item(Col_Level)
        End Get
    End Property

    ''' <summary>
    ''' 生产事件参数的
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateTreeEvent() As B1TreeEvent
        ' Only the identity fields are filled here, and callers set the action, row, column and
        ' key for each event. The wrapped form must have a current form.
        CreateTreeEvent = New B1TreeEvent()
        With CreateTreeEvent
            ._ItemUID = TreeUID
            ._FormUID = myCurrentForm.UniqueID
            ._FormType = myCurrentForm.TypeEx
        End With

    End Function

    Public ReadOnly Property TreeItem As SAPbouiCOM.Matrix

        Get
            ' The matrix is looked up on every access, so it always comes from the current form.
            Return myCurrentForm.Items.Item(TreeUID).Specific
        End Get
    End Property

    ''' <summary>
    ''' 自己处理一部分事件
    ''' </summary>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Sub B1Form_frm_ItemEvent(pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean) Handles myB1Form.frm_ItemEvent
        Try
            ' Events from other items on the form are ignored.
            If pVal.ItemUID = TreeUID Then
                If pVal.BeforeAction Then
                    ' Before-actions on row 0, the header, are cancelled, so header clicks reach
                    ' neither the client nor the tree logic.
                    If pVal.Row = 0 Then
                        BubbleEvent = False
                        Return
                    End If
                    '''单击行动作时间
                    If pVal.Row > 0 And pVal.Row <= TreeItem.RowCount Then
                        ' On a before-click on a real row, subscribers receive BubbleEvent by
                        ' reference and can cancel the click by setting it to False.
                        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Or pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                            Dim treeClickEvent As B1TreeEvent = CreateTreeEvent()
                            treeClickEvent._ActionSuccess = False
                            treeClickEvent._BeforeAction = True
                            treeClickEvent._ColUID = pVal.ColUID
                            treeClickEvent._Row = pVal.Row
                            treeClickEvent._EventType = TreeEventType.et_NodeClick
                            RaiseEvent B1TreeEvent(treeClickEvent, BubbleEvent)

                        End If
                    End If
                Else
                    ' After-actions on the header or on out-of-range rows raise nothing.
                    If pVal.Row > 0 And pVal.Row <= TreeItem.RowCount Then
                        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
                            Dim treeClickEvent As B1TreeEvent = CreateTreeEvent()
                            treeClickEvent._ActionSuccess = True
                            treeClickEvent._BeforeAction = False
                            treeClickEvent._ColUID = pVal.ColUID
                            treeClickEvent._Row = pVal.Row
                            treeClickEvent._EventType = TreeEventType.et_NodeClick
                            treeClickEvent._NodeKeyValue = getRowValue(Col_Key, pVal.Row)
                            ' Loads the clicked row into the user data sources so subscribers can
                            ' read its values through the udsCol_ properties.
                            TreeItem.GetLineData(pVal.Row)
                            ' A literal False is passed as AcceptChange, so nothing a subscriber
                            ' sets is seen here; after-events cannot be vetoed.
                            RaiseEvent B1TreeEvent(treeClickEvent, False)

                            '如果点击的是图片而且有子节点
                            If pVal.ColUID = Col_Icon Then
                                Dim statue As RowStatus = getRowStatus(pVal.ColUID, pVal.Row)


                                ' A closed node only raises ExpandLine; no rows are added here, so
                                ' the subscriber must insert the children and update the icon.
                                If statue = RowStatus.rs_COLLAPSE Then
                                    Dim ExpandLine As B1TreeEvent = CreateTreeEvent()
                                    ExpandLine._ActionSuccess = True
                                    ExpandLine._BeforeAction = False
                                    ExpandLine._ColUID = pVal.ColUID
                                    ExpandLine._Row = pVal.Row
                                    ExpandLine._EventType = TreeEventType.et_ExpandLine
                                    ExpandLine._NodeKeyValue = getRowValue(Col_Key, pVal.Row)

                                    RaiseEvent B1TreeEvent(ExpandLine, False)
                                ElseIf statue = RowStatus.rs_COLLAPSE_OPEN Then
                                    '关闭了的操作

                                    Dim changeStatueEvent As B1TreeEvent = CreateTreeEvent()
                                    ' Collapsing takes two phases. First comes a before-event,
                                    ' where the subscriber may set AcceptChange to False to keep
                                    ' the node open. If accepted, the rows are removed and the
                                    ' same object is raised again as a successful after-event.
                                    changeStatueEvent._ActionSuccess = False
                                    changeStatueEvent._BeforeAction = True
                                    changeStatueEvent._ColUID = pVal.ColUID
                                    changeStatueEvent._Row = pVal.Row
                                    changeStatueEvent._EventType = TreeEventType.et_CollspseLine
                                    changeStatueEvent._NodeKeyValue = getRowValue(Col_Key, pVal.Row)
                                    Dim AcceptChange As Boolean = True
                                    RaiseEvent B1TreeEvent(changeStatueEvent, AcceptChange)
                                    If AcceptChange Then
                                        ' pVal.Row is an Integer, so this calls the public
                                        ' CollspseLine(startRow), which also switches the icon to
                                        ' COLLAPSE.
                                        CollspseLine(pVal.Row)
                                        changeStatueEvent._ActionSuccess = True
                                        changeStatueEvent._BeforeAction = False
                                        RaiseEvent B1TreeEvent(changeStatueEvent, AcceptChange)

                                    End If


                                End If

                            End If

                        End If

                        ' This is checked separately from the click branch above, so an
                        ' ITEM_PRESSED on col_f raises only RowSelected.
                        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ColUID = Col_First Then
                            '如果点击行事件
                            Dim treeClickEvent As B1TreeEvent = CreateTreeEvent()
                            treeClickEvent._ActionSuccess = True
                            treeClickEvent._BeforeAction = False
                            treeClickEvent._ColUID = pVal.ColUID
                            treeClickEvent._Row = pVal.Row
                            treeClickEvent._EventType = TreeEventType.et_RowSelected
                            treeClickEvent._NodeKeyValue = getRowValue(Col_Key, pVal.Row)
                            RaiseEvent B1TreeEvent(treeClickEvent, True)

                        End If

                    End If

                End If

            End If

        Catch ex As Exception
            ' Errors, including those thrown by subscribers, are shown on the status bar and do
            ' not leave the form event.
            B1Addon.b.SBOAddOn.StatusBarMessage("不能识别的事件," & ex.Message & " by B1Tree.", BoStatusBarMessageType.smt_Error, BoMessageTime.bmt_Short)
        End Try
    End Sub

    Private Sub B1Form_frm_MenuEvent(pVal As B1MenuEvent, ByRef BubbleEvent As Boolean) Handles myB1Form.frm_MenuEvent
        Try
            If pVal.ItemUID = TreeUID Then
                ' Only after-actions are forwarded, with the node key read from the row the menu
                ' event carries.
                If Not pVal.BeforeAction Then
                    Dim treeclickEvent As B1TreeEvent = CreateTreeEvent()
                    treeclickEvent._ActionSuccess = True
                    treeclickEvent._BeforeAction = False
                    treeclickEvent._ColUID = pVal.ColUID
                    treeclickEvent._Row = pVal.Row
                    treeclickEvent._EventType = TreeEventType.et_MenuClick
                    treeclickEvent._MenuUID = pVal.MenuUID
                    treeclickEvent._NodeKeyValue = getRowValue(Col_Key, pVal.Row)
                    RaiseEvent B1TreeEvent(treeclickEvent, False)
                End If
            End If
        Catch ex As Exception
            B1Addon.b.SBOAddOn.StatusBarMessage("不能识别的事件," & ex.Message & " by B1Tree.", BoStatusBarMessageType.smt_Error, BoMessageTime.bmt_Short)
        End Try

    End Sub

    ''' <summary>
    '''  收起行 删除其下紧接的子行
    ''' </summary>
    ''' <param name="pVal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CollspseLine(pVal As B1ItemEvent) As Boolean
        Dim myMatrix As SAPbouiCOM.Matrix = TreeItem
        Dim i As Integer
        Dim fatherKey As String = B1Assistant.Matrix.GetCellValue(myMatrix, Col_Key, pVal.Row)
        i = pVal.Row + 1
        Try

            While i <= myMatrix.RowCount
                If B1Assistant.Matrix.GetCellValue(myMatrix, Col_Father, i) = fatherKey Then
                    myMatrix.DeleteRow(i)
                    i = i - 1
                Else
                    Exit While
                End If
                i = i + 1
            End While
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function CollspseLine(startRow As Integer) As Integer
        Try
            '此函数应该删除一行下面的东西
            '且只删除行的下面
            Dim r As Integer = startRow
            ' atRow is the row under inspection. It advances only when a row is kept, because
            ' DeleteRow shifts the following rows up.
            Dim atRow As Integer = startRow + 1
            Dim endRow As Integer


            Dim myMatrix As SAPbouiCOM.Matrix = TreeItem
            endRow = myMatrix.RowCount
            ' Keys are wrapped in single quotes so Contains matches whole keys. For example, a
            ' list holding 'A1'; does not match father A.
            Dim del_keyList As String = "'" & B1Assistant.Matrix.GetCellValue(myMatrix, Col_Key, startRow).ToString.Trim & "';"
            Dim topLevel As String

            ' The loop runs RowCount minus startRow times, once for each row originally below the
            ' start, because startRow is only a counter here. Example: start row 3 of 7 with key
            ' A, where rows 4 to 7 have fathers A, B (row 4's key), X and A. Row 4 is deleted and
            ' B is listed, then old row 5 is deleted, X's row is kept, and the last row is
            ' deleted. Descendants anywhere below are removed, as long as each child follows its
            ' father.
            While startRow < endRow
                topLevel = B1Assistant.Matrix.GetCellValue(myMatrix, Col_Father, atRow).ToString.Trim
                If del_keyList.Contains("'" & topLevel & "'") Then
                    Dim cur_key As String = B1Assistant.Matrix.GetCellValue(myMatrix, Col_Key, atRow).ToString.Trim
                    If Not del_keyList.Contains("'" & cur_key & "'") Then del_keyList &= "'" & cur_key & "';"
                    myMatrix.DeleteRow(atRow)
                Else
                    atRow += 1
                End If
                startRow += 1
            End While
            ' Deletions only happen below r, so r still addresses the collapsed node.
            SetRowStatus(r, RowStatus.rs_COLLAPSE)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Together with SetLineData, this lets callers load a row into the user data sources, change
    ''' udsCol_ values, and write the row back.
    ''' </summary>
    Public Sub GetLineData(iRow As Integer)

        TreeItem.GetLineData(iRow)

    End Sub
    Public Sub SetLineData(iRow As Integer)

        TreeItem.SetLineData(iRow)


    End Sub
    Private Function getRowValue(Col As String, Row As Integer) As String

        Return B1Assistant.Item.GetValue(myCurrentForm.UniqueID, TreeUID, Col, Row)


    End Function
    Private Sub SetIconValue(cRow As Integer, udsIcon As UserDataSource)

        Dim ctm As SAPbouiCOM.Matrix = myCurrentForm.Items.Item("10").Specific

        ctm.GetLineData(cRow)
        Dim curStatue As String = udsIcon.Value
        Select Case curStatue
            Case _Pic_COLLAPSE
                udsIcon.Value = _Pic_COLLAPSE_OPEN
            Case _Pic_COLLAPSE_OPEN
                udsIcon.Value = _Pic_COLLAPSE
        End Select

        ctm.SetLineData(cRow)
    End Sub
    Public Sub SetRowColumnValue(colUID As String, Row As Integer, Value As String)
        TreeItem.GetLineData(Row)
        ' The source is looked up through the column's DataBind.Alias, so any bound column works.
        ' Loading the row first means SetLineData writes the other bound values back unchanged.
        Dim s As SAPbouiCOM.UserDataSource = myB1Form.CurrentForm.DataSources.UserDataSources.Item(TreeItem.Columns.Item(colUID).DataBind.Alias)

        s.ValueEx = Value
        TreeItem.SetLineData(Row)
    End Sub
    '这个函数会调用数据源中的内容
    ''' <summary>
    ''' 设置行状态
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Public Sub SetRowStatus(row As Integer, status As RowStatus)
        ' Any other RowStatus value leaves the icon unchanged.
        Select Case status
            Case RowStatus.rs_COLLAPSE
                SetRowColumnValue(_Col_Icon, row, _Pic_COLLAPSE)
            Case RowStatus.rs_COLLAPSE_OPEN
                SetRowColumnValue(_Col_Icon, row, _Pic_COLLAPSE_OPEN)

            Case RowStatus.rs_NA
                SetRowColumnValue(_Col_Icon, row, _Pic_NoChilds)
        End Select


    End Sub

    Private Function getRowStatus(Col As String, Row As Integer) As RowStatus
        Dim statu As String = getRowValue(Col, Row)

        Select Case statu
            Case _Pic_COLLAPSE
                Return RowStatus.rs_COLLAPSE
            Case _Pic_COLLAPSE_OPEN
                Return RowStatus.rs_COLLAPSE_OPEN
            ' Unknown icon text is treated as a leaf as well.
            Case _Pic_NoChilds
                Return RowStatus.rs_NA
            Case Else
                Return RowStatus.rs_NA
        End Select
    End Function

    Private Function get_LevelChar(Level As Integer) As String
        Dim i As Integer
        Dim S As String = ""
        ' Level 3 gives two indent characters. Level 1 or lower gives none, because the loop does
        ' not run.
        For i = 1 To Level - 1
            S &= _LevelChar
        Next

        Return S
    End Function
    ''' <summary>
    ''' 设置行
    ''' </summary>
    ''' <param name="iRow"></param>
    ''' <param name="Col_Type"></param>
    ''' <param name="Col_TypeShow"></param>
    ''' <param name="Col_Key"></param>
    ''' <param name="Col_Descrp"></param>
    ''' <param name="Col_Level"></param>
    ''' <param name="Col_Father"></param>
    ''' <param name="RowStatus"></param>
    ''' <remarks></remarks>
    Public Sub SetRowValues(iRow As Integer, Col_Type As String, _
                            Col_TypeShow As String, Col_Key As String, Col_Descrp As String, _
                            Col_Level As Integer, Col_Father As String, RowStatus As RowStatus)

        ' An iRow of -1 appends a new row at the end. Otherwise the row is loaded first, so bound
        ' columns not set below, such as col_f, keep their current value.
        If Not iRow = -1 Then TreeItem.GetLineData(iRow)
        udsCol_Key.ValueEx = Col_Key
        udsCol_Icon.ValueEx = getRowStatuePicture(RowStatus)
        udsCol_Father.ValueEx = Col_Father
        udsCol_Level.ValueEx = Col_Level
        ' The displayed text is the indentation followed by the key; for example, level 2 with key
        ' K gives one full-width space and then K.
        udsCol_Show.ValueEx = get_LevelChar(Col_Level) & Col_Key
        udsCol_Descrp.ValueEx = Col_Descrp
        udsCol_Type.ValueEx = Col_Type
        udsCol_TypeShow.ValueEx = Col_TypeShow
        If iRow = -1 Then
            TreeItem.AddRow(1)
        Else
            TreeItem.SetLineData(iRow)
        End If

    End Sub

    Public Sub AddRowValues(fatherRow As Integer, Col_Type As String, _
                    Col_TypeShow As String, Col_Key As String, Col_Descrp As String, _
                    Col_Level As Integer, Col_Father As String, RowStatus As RowStatus)
        ' The father row is loaded first, so columns not overwritten below, such as col_f, are
        ' copied from the father into the new row.
        TreeItem.GetLineData(fatherRow)

        udsCol_Key.ValueEx = Col_Key
        udsCol_Icon.ValueEx = getRowStatuePicture(RowStatus)
        udsCol_Father.ValueEx = Col_Father
        udsCol_Level.ValueEx = Col_Level
        udsCol_Show.ValueEx = get_LevelChar(Col_Level) & Col_Key
        udsCol_Descrp.ValueEx = Col_Descrp
        udsCol_Type.ValueEx = Col_Type
        udsCol_TypeShow.ValueEx = Col_TypeShow

        ' Adds one row placed by fatherRow instead of at the end. Rows after it shift down, so any
        ' row numbers stored earlier may no longer point to the same nodes.
        TreeItem.AddRow(1, fatherRow)


    End Sub
    ''' <summary>
    ''' 返回 选中的行号 如果没有选中返回0
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TreeSelectedRow As Integer
        Get
            Dim i As Integer
            ' Returns the first selected row, scanning from row 1. Later selected rows are
            ' ignored, and 0 means nothing is selected.
            For i = 1 To TreeItem.RowCount
                If TreeItem.IsRowSelected(i) Then
                    Return i
                End If
            Next
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' This is the inverse of getRowStatus; any unknown status gives the leaf text.
    ''' </summary>
    Private Function getRowStatuePicture(status As RowStatus) As String
        Select Case status
            Case RowStatus.rs_COLLAPSE_OPEN
                Return _Pic_COLLAPSE_OPEN
            Case RowStatus.rs_COLLAPSE
                Return _Pic_COLLAPSE
            Case RowStatus.rs_NA
                Return _Pic_NoChilds
            Case Else
                Return _Pic_NoChilds
        End Select
    End Function


    ''' <summary>
    ''' Raised for every tree action. AcceptChange matters only for the before-click, where it is
    ''' the client's BubbleEvent, and for the collapse before-event.
    ''' </summary>
    Public Event B1TreeEvent(pEvent As IB1TreeEvent, ByRef AcceptChange As Boolean) Implements IB1Tree.B1TreeEvent
End Class

''' <summary>
''' 事件参数类
''' </summary>
''' <remarks></remarks>
Friend Class B1TreeEvent : Implements IB1TreeEvent

    ''' <summary>
    ''' The fields are Friend, so only this assembly fills them, and consumers see read-only
    ''' properties. A new object is an unsuccessful before-event with empty strings.
    ''' </summary>
    Friend _FormUID As String = String.Empty
    Friend _FormType As String = String.Empty
    Friend _ItemUID As String = String.Empty

    Friend _EventType As TreeEventType
    Friend _MenuUID As String = String.Empty
    Friend _NodeKeyValue As String = String.Empty
    ''' <summary>
    ''' This is the matrix row of the node; for menu events it is the row the menu event carried.
    ''' </summary>
    Friend _Row As Integer
    Friend _ColUID As String = String.Empty
    Friend _ActionSuccess As Boolean = False
    Friend _BeforeAction As Boolean = True
    Public ReadOnly Property ActionSuccess As Boolean Implements IB1TreeEvent.ActionSuccess
        Get
            Return _ActionSuccess
        End Get
    End Property

    Public ReadOnly Property BeforeAction As Boolean Implements IB1TreeEvent.BeforeAction
        Get
            Return _BeforeAction
        End Get
    End Property

    Public ReadOnly Property ColUID As String Implements IB1TreeEvent.ColUID
        Get
            Return _ColUID
        End Get
    End Property

    Public ReadOnly Property EventType As TreeEventType Implements IB1TreeEvent.EventType
        Get
            Return _EventType
        End Get
    End Property

    Public ReadOnly Property FormType As String Implements IB1TreeEvent.FormType
        Get
            Return _FormType
        End Get
    End Property

    Public ReadOnly Property FormUID As String Implements IB1TreeEvent.FormUID
        Get
            Return _FormUID
        End Get
    End Property

    Public ReadOnly Property ItemUID As String Implements IB1TreeEvent.ItemUID
        Get
            Return _ItemUID
        End Get
    End Property

    Public ReadOnly Property MenuUID As String Implements IB1TreeEvent.MenuUID
        Get
            Return _MenuUID
        End Get
    End Property

    ''' <summary>
    ''' The key stays empty for before-click events, which do not read it.
    ''' </summary>
    Public ReadOnly Property NodeKeyValue As String Implements IB1TreeEvent.NodeKeyValue
        Get
            Return _NodeKeyValue
        End Get
    End Property

    Public ReadOnly Property Row As Integer Implements IB1TreeEvent.Row
        Get
            Return _Row
        End Get
    End Property
End Class
