' Static helpers that read, write, enable and show SAP Business One form items, working out the
' concrete control type from Item.Type and casting Item.Specific to it. Most operations have three
' overloads taking an Item, a Form plus item UID, or a form UID plus item UID. Each overload
' resolves the Item and calls the Item-based version, and the form-UID overloads look the form up
' through the cached SBOApp. GetValue reads what the control shows, while GetValueDs reads through
' the control's data binding from the form's DB data source, data table or user data source. Check
' boxes and option buttons use "Y"/"N" both when reading and when writing.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace B1Assistant
    Public Class Item
        Public Shared SBOApp As SAPbouiCOM.Application
        Public Shared SBOCompany As SAPbobsCOM.Company
        ''' <summary>
        ''' Runs once, before the first use of any shared member. If B1Connections is not ready, it
        ''' throws, and the .NET runtime then reports a type initialization failure on later access
        ''' to the class.
        ''' </summary>
        Shared Sub New()
            If B1Connections.CreateInstance.SBOApp Is Nothing Then Throw New Exception("Sbo Application Object is not initialized.")
            If B1Connections.CreateInstance.SBOCompany Is Nothing Then Throw New Exception("Sbo Company Object is not initialized.")
            SBOApp = B1Connections.CreateInstance.SBOApp
            SBOCompany = B1Connections.CreateInstance.SBOCompany
        End Sub
        ''' <summary>
        ''' Reports the table and alias that a bindable control is linked to. The out values are
        ''' cleared first, so item types other than check box, combo box, edit and option button
        ''' come back as two empty strings.
        ''' </summary>
        Public Shared Sub GetBindDataInf(ByVal itm As SAPbouiCOM.Item, ByRef BindTable As String, ByRef BindAlias As String)
            Try

                BindTable = ""
                BindAlias = ""
                Select Case itm.Type
                    Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                        Dim o As SAPbouiCOM.CheckBox
                        o = itm.Specific
                        BindTable = o.DataBind.TableName
                        BindAlias = o.DataBind.Alias
                    Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                        Dim o As SAPbouiCOM.ComboBox
                        o = itm.Specific
                        BindTable = o.DataBind.TableName
                        BindAlias = o.DataBind.Alias
                    Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_EXTEDIT
                        Dim o As SAPbouiCOM.EditText
                        o = itm.Specific
                        BindTable = o.DataBind.TableName
                        BindAlias = o.DataBind.Alias
                    Case SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON
                        Dim o As SAPbouiCOM.OptionBtn
                        o = itm.Specific
                        BindTable = o.DataBind.TableName
                        BindAlias = o.DataBind.Alias
                End Select
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the DataBind object for the same four control families as GetBindDataInf, and
        ''' Nothing for any other item type. GetValueDs reads properties from the result straight
        ''' away, so it expects one of these types.
        ''' </summary>
        Public Shared Function GetBindData(ByVal itm As SAPbouiCOM.Item) As SAPbouiCOM.DataBind
            Try
                Select Case itm.Type
                    Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                        Dim o As SAPbouiCOM.CheckBox
                        o = itm.Specific
                        Return o.DataBind
                    Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                        Dim o As SAPbouiCOM.ComboBox
                        o = itm.Specific
                        Return o.DataBind
                    Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_EXTEDIT
                        Dim o As SAPbouiCOM.EditText
                        o = itm.Specific
                        Return o.DataBind

                    Case SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON
                        Dim o As SAPbouiCOM.OptionBtn
                        o = itm.Specific
                        Return o.DataBind
                End Select
                Return Nothing
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Has no As clause, so the return type is Object. A combo box with no selection gives "".
        ''' Item types not listed give Nothing.
        ''' </summary>
        Public Shared Function GetValue(ByVal Item As SAPbouiCOM.Item)
            Select Case Item.Type
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    Dim oitem As SAPbouiCOM.CheckBox
                    oitem = Item.Specific
                    If oitem.Checked Then Return "Y" Else Return "N"
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    Dim oitem As SAPbouiCOM.ComboBox
                    oitem = Item.Specific
                    If oitem.Selected Is Nothing Then Return "" Else Return oitem.Selected.Value
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                    Dim oitem As SAPbouiCOM.EditText
                    oitem = Item.Specific
                    Return oitem.Value
                Case SAPbouiCOM.BoFormItemTypes.it_EXTEDIT
                    Dim oitem As SAPbouiCOM.EditText
                    oitem = Item.Specific
                    Return oitem.Value
                Case SAPbouiCOM.BoFormItemTypes.it_STATIC
                    Dim oitem As SAPbouiCOM.StaticText
                    oitem = Item.Specific
                    Return oitem.Caption
                Case SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON
                    Dim oitem As SAPbouiCOM.OptionBtn
                    oitem = Item.Specific
                    If oitem.Selected Then Return "Y" Else Return "N"
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Resolves the item by UID on the given form and uses the Item-based lookup.
        ''' </summary>
        Public Shared Function GetValue(ByVal oform As SAPbouiCOM.Form, ByVal ItemUID As String)
            Dim Item As SAPbouiCOM.Item = oform.Items.Item(ItemUID)
            Return GetValue(Item)
        End Function

        ''' <summary>
        ''' Reads the value through the binding instead of the control. A non-empty TableName is
        ''' matched first against DB data sources and then against data table UniqueIDs. An empty
        ''' TableName means a user data source whose UID is the alias. The result is Nothing when
        ''' the item is unbound, the alias is empty or no source matches.
        ''' </summary>
        Public Shared Function GetValueDs(ByVal oform As SAPbouiCOM.Form, ByVal ItemUID As String)
            Dim DBds As SAPbouiCOM.DBDataSource
            Dim BindInfo As SAPbouiCOM.DataBind
            Dim DBdataTable As SAPbouiCOM.DataTable
            Dim Item As SAPbouiCOM.Item
            Dim UserDs As SAPbouiCOM.UserDataSource
            Try
                Item = oform.Items.Item(ItemUID)
                BindInfo = GetBindData(Item)
                If BindInfo.DataBound Then
                    If BindInfo.Alias <> "" Then
                        If BindInfo.TableName <> "" Then
                            For i As Integer = 0 To oform.DataSources.DBDataSources.Count - 1
                                If BindInfo.TableName = oform.DataSources.DBDataSources.Item(i).TableName Then
                                    DBds = oform.DataSources.DBDataSources.Item(i)
                                    ' Reads the field at the data source's current Offset, which
                                    ' is its current record, with trailing spaces removed.
                                    Return DBds.GetValue(BindInfo.Alias, DBds.Offset).TrimEnd
                                End If
                            Next

                            For i As Integer = 0 To oform.DataSources.DataTables.Count - 1
                                If BindInfo.TableName = oform.DataSources.DataTables.Item(i).UniqueID Then
                                    DBdataTable = oform.DataSources.DataTables.Item(i)
                                    ' Reads the data table cell in the row at Rows.Offset. Unlike
                                    ' the DB data source path, this value is not trimmed.
                                    Return DBdataTable.GetValue(BindInfo.Alias, DBdataTable.Rows.Offset)
                                End If
                            Next
                        Else
                            ' The user data source is looked up by the alias as its UID, and
                            ' ValueEx returns its value as a string.
                            UserDs = oform.DataSources.UserDataSources.Item(BindInfo.Alias)
                            Return UserDs.ValueEx
                        End If
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Shared Function GetValue(ByVal FormUID As String, ByVal ItemUID As String) As Object
            Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
            Dim Item As SAPbouiCOM.Item = Form.Items.Item(ItemUID)
            Return GetValue(Item)
        End Function

        Public Shared Function GetValueDs(ByVal FormUID As String, ByVal ItemUID As String) As Object
            Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
            Return GetValueDs(Form, ItemUID)
        End Function
        ''' <summary>
        ''' Reads either a matrix cell or a plain item value. Matrix items go through
        ''' Matrix.GetCellValue with the given column and row. The listed simple types ignore Col
        ''' and Row. value starts as a new Object rather than Nothing, so any other item type,
        ''' extended edit included, returns that empty object.
        ''' </summary>
        Public Shared Function GetValue(ByVal FormUID As String, ByVal ItemUID As String, ByVal Col As String, ByVal Row As Integer) As Object
            Dim value As Object
            value = New Object
            Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
            Dim Item As SAPbouiCOM.Item = Form.Items.Item(ItemUID)
            If Item.Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                Dim oMatrix As SAPbouiCOM.Matrix
                oMatrix = Form.Items.Item(ItemUID).Specific
                value = Matrix.GetCellValue(oMatrix, Col, Row)
            End If
            ' This check is separate from the matrix check. Only the listed types are read through
            ' GetValue(Item).
            If (Item.Type = SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX _
                          Or Item.Type = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX Or Item.Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Or _
                          Item.Type = SAPbouiCOM.BoFormItemTypes.it_STATIC Or Item.Type = SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON) Then
                value = GetValue(Item)
            End If
            Return value
        End Function
        ''' <summary>
        ''' Item types not handled in the Select do nothing. Any exception from a branch is
        ''' rethrown, except for edit items.
        ''' </summary>
        Public Shared Sub SetValue(ByVal Item As SAPbouiCOM.Item, ByVal Value As Object, Optional ByVal comboxSearchKey As SAPbouiCOM.BoSearchKey = SAPbouiCOM.BoSearchKey.psk_ByValue)
            Try
                Select Case Item.Type
                    Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                        Dim oitem As SAPbouiCOM.CheckBox
                        oitem = Item.Specific
                        ' Only the exact value "Y" checks the box, and any other value, including
                        ' "y" or Nothing, clears it.
                        If (Value = "Y") Then oitem.Checked = True Else oitem.Checked = False
                    Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                        Dim oitem As SAPbouiCOM.ComboBox
                        oitem = Item.Specific
                        ' The search key decides how Value is matched in the combo box's list: by
                        ' its value, by position, or by its description. Any other key leaves the
                        ' selection unchanged.
                        Select Case comboxSearchKey
                            Case SAPbouiCOM.BoSearchKey.psk_ByValue
                                oitem.Select(Value, SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Case SAPbouiCOM.BoSearchKey.psk_Index
                                oitem.Select(Value, SAPbouiCOM.BoSearchKey.psk_Index)
                            Case SAPbouiCOM.BoSearchKey.psk_ByDescription
                                oitem.Select(Value, SAPbouiCOM.BoSearchKey.psk_ByDescription)
                        End Select

                    Case SAPbouiCOM.BoFormItemTypes.it_EDIT, SAPbouiCOM.BoFormItemTypes.it_EXTEDIT
                        Dim oitem As SAPbouiCOM.EditText
                        oitem = Item.Specific
                        ' An error from assigning the edit value is swallowed, so the call still
                        ' returns normally when the assignment fails.
                        Try
                            oitem.Value = Value
                        Catch ex As Exception

                        End Try
                    Case SAPbouiCOM.BoFormItemTypes.it_STATIC
                        Dim oitem As SAPbouiCOM.StaticText
                        oitem = Item.Specific
                        oitem.Caption = Value
                    Case SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON
                        Dim oitem As SAPbouiCOM.OptionBtn
                        oitem = Item.Specific
                        If Value = "Y" Then oitem.Selected = True Else oitem.Selected = False
                End Select
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Shared Sub SetValue(ByVal oform As SAPbouiCOM.Form, ByVal ItemUID As String, ByVal Value As Object, Optional ByVal comboxSearchKey As SAPbouiCOM.BoSearchKey = SAPbouiCOM.BoSearchKey.psk_ByValue)
            Try
                Dim Item As SAPbouiCOM.Item = oform.Items.Item(ItemUID)
                SetValue(Item, Value, comboxSearchKey)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Shared Sub SetValue(ByVal FormUID As String, ByVal ItemUID As String, ByVal Value As Object, Optional ByVal comboxSearchKey As SAPbouiCOM.BoSearchKey = SAPbouiCOM.BoSearchKey.psk_ByValue)
            Try

                Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
                Dim Item As SAPbouiCOM.Item = Form.Items.Item(ItemUID)
                SetValue(Item, Value, comboxSearchKey)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Writes straight to a DB data source field at its current Offset, whichever item displays
        ''' it. A call with four String arguments binds here rather than to the overload that takes
        ''' a combo search key.
        ''' </summary>
        Public Shared Sub SetValue(ByVal FormUID As String, ByVal DBdbds As String, ByVal Fields As String, ByVal Value As String)
            Try
                Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
                Dim DS As SAPbouiCOM.DBDataSource
                DS = Form.DataSources.DBDataSources.Item(DBdbds)
                DS.SetValue(Fields, DS.Offset, Value)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Adds to a numeric field or appends text. Both Value and the current text are parsed with
        ''' Decimal.TryParse under the current culture. If both parse, the sum is written back, so
        ''' "10" plus 5 gives "15". If either side fails to parse, Value's text is appended, so
        ''' "abc" plus 5 gives "abc5", and "10" plus "x" gives "10x". Only edit and static items are
        ''' handled, and every other type throws.
        ''' </summary>
        Public Shared Sub AddValue(ByVal Item As SAPbouiCOM.Item, ByVal Value As Object)
            Try
                Dim Value1 As Decimal
                Dim Value2 As Decimal
                Select Case Item.Type
                    Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                        Dim oitem As SAPbouiCOM.EditText
                        oitem = Item.Specific()
                        If Decimal.TryParse(Value, Value1) Then
                            If Decimal.TryParse(oitem.Value, Value2) Then
                                oitem.Value = (Value1 + Value2)
                            Else
                                oitem.Value = oitem.Value & Value.ToString
                            End If
                        Else
                            oitem.Value = oitem.Value & Value.ToString
                        End If
                    Case SAPbouiCOM.BoFormItemTypes.it_STATIC
                        Dim oitem As SAPbouiCOM.StaticText
                        oitem = Item.Specific
                        If Decimal.TryParse(Value, Value1) Then
                            If Decimal.TryParse(oitem.Caption, Value2) Then
                                oitem.Caption = (Value1 + Value2)
                            Else
                                oitem.Caption = oitem.Caption & Value.ToString
                            End If
                        Else
                            oitem.Caption = oitem.Caption & Value.ToString
                        End If
                    Case Else
                        Throw New Exception("faild item type not support.")
                End Select
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Resolves the item on the given form and uses the Item-based AddValue, with the same type
        ''' rules.
        ''' </summary>
        Public Shared Sub AddValue(ByVal oform As SAPbouiCOM.Form, ByVal ItemUID As String, ByVal Value As Object)
            Try
                Dim Item As SAPbouiCOM.Item = oform.Items.Item(ItemUID)
                AddValue(Item, Value)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Looks the form up by UID through SBOApp and then uses the Item-based AddValue.
        ''' </summary>
        Public Shared Sub AddValue(ByVal FormUID As String, ByVal ItemUID As String, ByVal Value As Object)
            Try
                Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
                Dim Item As SAPbouiCOM.Item = Form.Items.Item(ItemUID)
                AddValue(Item, Value)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' The single-item SetEnabled and SetVisible overloads set the property directly. Unlike
        ''' the array overloads, they do no focus handling.
        ''' </summary>
        Public Shared Sub SetEnabled(ByVal Item As SAPbouiCOM.Item, ByVal Value As Boolean)
            Try
                Item.Enabled = Value
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Shared Sub SetEnabled(ByVal oForm As SAPbouiCOM.Form, ByVal ItemUID As String, ByVal Value As Boolean)
            Try
                Dim Item As SAPbouiCOM.Item = oForm.Items.Item(ItemUID)
                SetEnabled(Item, Value)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Shared Sub SetEnabled(ByVal FormUID As String, ByVal ItemUID As String, ByVal Value As Boolean)
            Try
                Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
                Dim Item As SAPbouiCOM.Item = Form.Items.Item(ItemUID)
                SetEnabled(Item, Value)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' A Nothing array is a no-op. Items already in the requested state are skipped.
        ''' </summary>
        Public Shared Sub SetEnabled(ByVal oform As SAPbouiCOM.Form, ByVal Items() As String, ByVal Enabled As Boolean)
            Try
                If Items Is Nothing Then Exit Sub
                Dim UID As String
                For Each UID In Items
                    Dim Item As SAPbouiCOM.Item = oform.Items.Item(UID)
                    If Item.Enabled <> Enabled Then
                        ' When the item to change is the focused item on the selected form, focus
                        ' first moves to the first other check box, edit, extended edit or combo
                        ' box in form order. If no such item exists, focus stays where it was.
                        If oform.Selected AndAlso oform.ActiveItem = Item.UniqueID Then
                            Dim pItem As SAPbouiCOM.Item
                            For p As Integer = 0 To oform.Items.Count - 1
                                pItem = oform.Items.Item(p)
                                If pItem.UniqueID <> Item.UniqueID AndAlso (pItem.Type = SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX Or pItem.Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Or pItem.Type = SAPbouiCOM.BoFormItemTypes.it_EXTEDIT Or pItem.Type = SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX) Then
                                    oform.ActiveItem = pItem.UniqueID
                                    Exit For
                                End If
                            Next
                        End If
                        Item.Enabled = Enabled
                    End If
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        Public Shared Sub SetVisible(ByVal Item As SAPbouiCOM.Item, ByVal Value As Boolean)
            Try
                Item.Visible = Value
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Shared Sub SetVisible(ByVal oForm As SAPbouiCOM.Form, ByVal ItemUID As String, ByVal Value As Boolean)
            Try
                Dim Item As SAPbouiCOM.Item = oForm.Items.Item(ItemUID)
                SetVisible(Item, Value)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Shared Sub SetVisible(ByVal FormUID As String, ByVal ItemUID As String, ByVal Value As Boolean)
            Try
                Dim Form As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
                Dim Item As SAPbouiCOM.Item = Form.Items.Item(ItemUID)
                SetVisible(Item, Value)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' A Nothing array is a no-op. Visible is only assigned to items whose current state
        ''' differs.
        ''' </summary>
        Public Shared Sub SetVisible(ByVal oform As SAPbouiCOM.Form, ByVal Items() As String, ByVal IsVisibled As Boolean)
            Try
                If Items Is Nothing Then Exit Sub
                Dim UID As String
                For Each UID In Items
                    Dim Item As SAPbouiCOM.Item = oform.Items.Item(UID)
                    If Item.Visible <> IsVisibled Then
                        Item.Visible = IsVisibled
                    End If
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' System forms are left untouched. The form is frozen, AutoManaged is turned off and the
        ''' form is switched to view mode. The listed items, plus the items with UIDs "1" and "2",
        ''' are then enabled. enableItems must not be Nothing.
        ''' </summary>
        Public Shared Sub SetDisabled(ByVal oform As SAPbouiCOM.Form, ByVal enableItems() As String)
            Try
                If oform.IsSystem Then Exit Sub
                oform.Freeze(True)
                Dim ssu As Boolean = oform.AutoManaged
                oform.AutoManaged = False
                Dim mode As SAPbouiCOM.BoFormMode = oform.Mode
                oform.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                Try
                    For Each segid As String In enableItems
                        oform.Items.Item(segid).Enabled = True
                    Next
                    oform.Items.Item("1").Enabled = True
                    oform.Items.Item("2").Enabled = True
                Finally
                    oform.Mode = mode
                    oform.AutoManaged = ssu
                    oform.Freeze(False)
                End Try
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
    End Class
End Namespace
