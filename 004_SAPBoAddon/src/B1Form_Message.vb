'System form/application form
'/// <exclude />
Public Class B1Form_Message
    Inherits B1Form

    Protected Overrides Function BeforeSaveCheckFormData() As Boolean


    End Function

    Protected Overrides Sub FormEditModeChange(ByVal frmEditMode As frmItemEditMode)

    End Sub

    Protected Overrides Sub FormInfoSetting(ByVal FormSetting As B1FormSetting)
        ' Binds this class to form type "198". LoadBoundForm returns at once for any other TypeEx.
        Me.FormSetting.FormType = "198"
    End Sub

    Protected Overrides Sub InitializeForm(ByVal InitPar As B1FormInitializePar)

    End Sub

    Private Sub B1Form_Message_frm_ItemEvent(ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.frm_ItemEvent
        Try
            ' Only after-events are handled.
            If pVal.BeforeAction Then Exit Sub

            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED And pVal.ItemUID = "6" And pVal.Row > 0 Then
                LoadBoundForm(CurrentForm, pVal.Row)
            End If

        Catch ex As Exception
            ' The original exception is not kept, so callers see only this message.
            Throw New Exception("Item event handle failed.")
        End Try
    End Sub


    Public Sub LoadBoundForm(ByVal oform As SAPbouiCOM.Form, ByVal Row As Integer)
        Dim oc As SAPbouiCOM.Column
        Dim DocKey As String
        Dim oEditBox As SAPbouiCOM.EditText
        Dim keyItemUID As String
        Dim formFile As String
        Dim ObjectType As String = String.Empty
        Dim objMatrix As SAPbouiCOM.Matrix
        Dim oCol As SAPbouiCOM.Column
        Dim FormHeaderColumnName As String

        keyItemUID = String.Empty
        formFile = String.Empty
        FormHeaderColumnName = String.Empty
        Try
            If Not oform.TypeEx = "198" Then Exit Sub
            objMatrix = oform.Items.Item("6").Specific
            ' Columns are found by trimmed title, not by UID. An absent column leaves its value
            ' empty, and if two columns share a title the later one wins.
            For Each oCol In objMatrix.Columns
                If oCol.Title.Trim = "ObjectCode" Then
                    ObjectType = B1Assistant.Matrix.GetCellValue(objMatrix, oCol.UniqueID, Row)
                ElseIf oCol.Title.Trim = "KeyItemUID" Then
                    keyItemUID = B1Assistant.Matrix.GetCellValue(objMatrix, oCol.UniqueID, Row)
                ElseIf oCol.Title.Trim = "FormFile" Then
                    FormHeaderColumnName = B1Assistant.Matrix.GetCellValue(objMatrix, oCol.UniqueID, Row)
                End If
            Next

            oc = objMatrix.Columns.Item(1)

            Dim objLinkedButton As SAPbouiCOM.LinkedButton = oc.ExtendedObject
            ' The document opens only when the linked button of the column at index 1 targets the
            ' object type read from the ObjectCode cell. Otherwise nothing happens.
            If objLinkedButton.LinkedObjectType = ObjectType Then
                oEditBox = oc.Cells.Item(Row).Specific
                DocKey = oEditBox.Value
                InitializeBoundForm(FormHeaderColumnName, DocKey, keyItemUID)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub InitializeBoundForm(ByVal formName As String, ByVal docKey As String, ByVal keyItemUID As String)
        Dim Enabled As Boolean
        Dim oForm As SAPbouiCOM.Form
        Try
            oForm = B1Assistant.Form.LoadToSBOApplciation(B1Addon.b.FolderForm & formName, B1Addon.b.FolderIcon, True, -1)
            Enabled = oForm.Items.Item(keyItemUID).Enabled
            ' Find mode is set before the key is written so the value acts as the search
            ' criterion. The key item ends disabled even when it started enabled.
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
            If Not Enabled Then
                oForm.Items.Item(keyItemUID).Enabled = True
            End If
            B1Assistant.Item.SetValue(oForm, keyItemUID, docKey)
            oForm.Items.Item("1").Click()
            oForm.Items.Item(keyItemUID).Enabled = False
        Catch ex As Exception
            Throw New Exception("Initialize from faild. --" & formName)
        End Try
    End Sub
End Class
