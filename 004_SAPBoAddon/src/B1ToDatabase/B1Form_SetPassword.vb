Namespace B1ToDatabase
Public Class B1Form_SetPassword : Inherits B1Form

#Region "override function"

    ''' <summary>
    ''' Always returns True, so no field check blocks a save of this form.
    ''' </summary>
    Protected Overrides Function BeforeSaveCheckFormData() As Boolean

        Return True

    End Function

    Protected Overrides Sub FormEditModeChange(ByVal frmEditMode As frmItemEditMode)

    End Sub

    Protected Overrides Sub FormInfoSetting(ByVal FormSetting As B1FormSetting)
        With Me.FormSetting
            ' FormType must equal the "PELVIVIO_SetPassword" string the menu passes to ShowForm,
            ' and the item-event handler compares against it to ignore events from other forms.
            .FormType = "PELVIVIO_SetPassword" : .FormFileName = "PELVIVIO_SetPassword.srf" : .FormFileIsResource = True
        End With
    End Sub

    Protected Overrides Sub InitializeForm(ByVal InitPar As B1FormInitializePar)
        ' Fills the fields from the stored, encoded connection settings each time the form is
        ' initialized.
        InitForm()
    End Sub

#End Region

#Region "Intern"

    ''' <summary>
    ''' Before a press of item "1" in update mode it saves the settings to the config file; after a
    ''' change in item "4" or "10" it updates the dependent data sources.
    ''' </summary>
    Private Sub B1Form_SetPassword_frm_ItemEvent(ByVal pVal As B1AddonBase.B1ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.frm_ItemEvent

        Try
            ' The handler can receive events of other form types; those return with no action.
            If pVal.FormTypeEx <> Me.FormType Then : Exit Sub : End If

            If pVal.BeforeAction Then
                ' The And operators evaluate all three conditions. UpdateConfig runs before the
                ' button's own action and never sets BubbleEvent, so answering No only skips the
                ' file write while the press still goes ahead.
                If (pVal.FormMode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE _
                    And pVal.ItemUID = "1" _
                    And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED) Then
                    UpdateConfig(pVal.FormUID)
                End If
            Else
                ' Both checks run in the after-action pass, so the new value is already in the
                ' item.
                If (pVal.ItemUID = "4" And pVal.ItemChanged) Then DbServerChange(pVal.FormUID)
                If (pVal.ItemUID = "10" And pVal.ItemChanged) Then PasswordChange(pVal.FormUID)

            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the real password apart from the masked display. A value in item "10" other than
    ''' "******" is copied to the "password" data source, then "heid" is reset to the mask. Typing
    ''' "abc" stores "abc"; leaving "******" keeps the previous password.
    ''' </summary>
    Private Sub PasswordChange(ByVal FormUID As String)
        Try
            Dim owForm As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
            If SAPBoAddon.B1Assistant.Item.GetValue(owForm, "10") <> "******" Then
                owForm.DataSources.UserDataSources.Item("password").Value = SAPBoAddon.B1Assistant.Item.GetValue(owForm, "10")
            End If
            owForm.DataSources.UserDataSources.Item("heid").Value = "******"
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Reads server, database, user and password from items "4", "6", "8" and "11", asks for
    ''' confirmation, then writes each value, encoded by Encrypto, to its connectionStrings node.
    ''' </summary>
    Private Sub UpdateConfig(ByVal FormUID As String)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
            Dim svr As String = SAPBoAddon.B1Assistant.Item.GetValue(oForm, "4")
            Dim cat As String
            cat = SAPBoAddon.B1Assistant.Item.GetValue(oForm, "6")
            Dim username As String = SAPBoAddon.B1Assistant.Item.GetValue(oForm, "8")
            Dim password As String
            password = SAPBoAddon.B1Assistant.Item.GetValue(oForm, "11")
            ' MessageBox returns the 1-based index of the pressed button, so 2 means the second
            ' button ("否") and nothing is written.
            If SBOApp.MessageBox("是否要更新？", "2", "是", "否") = 2 Then Exit Sub
            ' The four writes are separate, so if one throws, the nodes written before it keep
            ' their new values.
            SAPBoAddon.B1Assistant.File.WriteConfigNode("configuration/connectionStrings/Server", Encrypto(svr))
            SAPBoAddon.B1Assistant.File.WriteConfigNode("configuration/connectionStrings/Database", Encrypto(cat))
            SAPBoAddon.B1Assistant.File.WriteConfigNode("configuration/connectionStrings/Username", Encrypto(username))
            SAPBoAddon.B1Assistant.File.WriteConfigNode("configuration/connectionStrings/Password", Encrypto(password))
        Catch e As Exception
            ' The stack trace is shown to the user, and the exception is then rethrown to the
            ' item-event handler.
            SBOApp.MessageBox(e.StackTrace)
            Throw e
        End Try

    End Sub

    ''' <summary>
    ''' After a server change, sets the database to the CompanyDB of the current SBOCompany
    ''' connection and the user to "sa", clears the stored password, then clicks item "10".
    ''' </summary>
    Private Sub DbServerChange(ByVal FormUID As String)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOApp.Forms.Item(FormUID)
            oForm.DataSources.UserDataSources.Item("database").Value = SBOCompany.CompanyDB
            oForm.DataSources.UserDataSources.Item("username").Value = "sa"
            oForm.DataSources.UserDataSources.Item("password").Value = ""
            oForm.Items.Item("10").Click(SAPbouiCOM.BoCellClickType.ct_Collapsed)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' Decodes each connectionStrings node with Decrypto, so an empty node gives an empty field.
    ''' The password display gets only the mask.
    ''' </summary>
    Private Sub InitForm()
        Try
            Dim oForm As SAPbouiCOM.Form = Me.CurrentForm
            oForm.DataSources.UserDataSources.Item("server").Value = Decrypto(SAPBoAddon.B1Assistant.File.ReadConfigNode("configuration/connectionStrings/Server"))
            oForm.DataSources.UserDataSources.Item("database").Value = Decrypto(SAPBoAddon.B1Assistant.File.ReadConfigNode("configuration/connectionStrings/Database"))
            oForm.DataSources.UserDataSources.Item("username").Value = Decrypto(SAPBoAddon.B1Assistant.File.ReadConfigNode("configuration/connectionStrings/Username"))
            oForm.DataSources.UserDataSources.Item("heid").Value = "******"
            oForm.DataSources.UserDataSources.Item("password").Value = Decrypto(SAPBoAddon.B1Assistant.File.ReadConfigNode("configuration/connectionStrings/Password"))

            ' In OK mode the save branch of the item-event handler, which requires update mode,
            ' does not fire until the form moves to update mode.
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Encodes text as a bit string: each ASCII byte becomes 8 binary digits via ToBinary, then
    ''' every digit is inverted. "A" (65) gives "01000001", inverted to "10111110", so the output is
    ''' eight digits per input character.
    ''' </summary>
    Public Function Encrypto(ByVal Values As String) As String
        Dim ConvArray() As Byte
        Dim Result As String = String.Empty
        Dim BStr As String = ""
        Try
            ' ASCII encoding turns characters outside 0–127 into "?" (63), so such characters do
            ' not survive a round trip through Decrypto.
            ConvArray = Text.Encoding.ASCII.GetBytes(Values)
            For Each byt In ConvArray
                Dim intValue As Integer
                ' A byte of 0 makes ToBinary return an empty string, so that character contributes
                ' no digits.
                intValue = Int32.Parse(byt.ToString())
                '二进制字符串
                Result = Result & ToBinary(intValue)
            Next

            ' Inverts each digit: a "1" becomes "0" and anything else becomes "1".
            For i As Integer = 0 To Result.Length - 1

                If Result.Substring(i, 1) = "1" Then : BStr = BStr & "0"
                Else : BStr = BStr & "1"
                End If

            Next
            Return BStr
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Builds the binary form by repeated division by 2, prepending each remainder. For example, 5
    ''' gives "101", which Fill pads to "00000101". Zero or negative input skips the loop and yields
    ''' an empty string.
    ''' </summary>
    Public Function ToBinary(ByVal piNumber As Integer) As String

        Dim oStrBuilder As String = ""
        While piNumber > 0
            oStrBuilder = piNumber Mod 2 & oStrBuilder
            piNumber \= 2
        End While
        Return Fill(oStrBuilder)

    End Function

    ''' <summary>
    ''' Left-pads a binary string with zeros to 8 characters; strings that are empty or longer than
    ''' 7 characters come back unchanged.
    ''' </summary>
    Public Function Fill(ByVal pStrSource As String) As String

        Select Case pStrSource.Length
            Case 1 : Return "0000000" & pStrSource
            Case 2 : Return "000000" & pStrSource
            Case 3 : Return "00000" & pStrSource
            Case 4 : Return "0000" & pStrSource
            Case 5 : Return "000" & pStrSource
            Case 6 : Return "00" & pStrSource
            Case 7 : Return "0" & pStrSource
            Case Else
                Return pStrSource
        End Select
    End Function

    ''' <summary>
    ''' Reverses Encrypto by inverting every digit, then reading 8-digit groups through ToInt and
    ''' Chr. "10111110" becomes "01000001", then 65, then "A". An empty input returns an empty
    ''' string.
    ''' </summary>
    Public Function Decrypto(ByVal Values As String) As String
        Dim Result As String = ""  '二进制字符串
        Dim BTemp As String = ""  '二进制中间字符串
        Dim BStr As String = ""
        Try
            For i As Integer = 0 To Values.Length - 1
                If Values.Substring(i, 1) = "1" Then
                    Result = Result & "0"
                Else
                    Result = Result & "1"
                End If
            Next
            ' If the length is not a multiple of 8, Substring on the last group throws, and the
            ' exception is rethrown to the caller.
            For i As Integer = 0 To Result.Length - 1 Step 8
                BTemp = Result.Substring(i, 8)
                BStr = BStr + Chr(ToInt(BTemp))
            Next

            Return BStr
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Converts a string of 0s and 1s to an integer, most significant digit first; "01000001" is 64
    ''' + 1 = 65.
    ''' </summary>
    Public Function ToInt(ByVal pStrBinary As String) As Integer

        Dim aChars() As Char = pStrBinary.ToCharArray()
        Dim iIntValue As Integer = 0
        Dim iCurrBinaryValue As Integer = 0
        For i As Integer = 0 To aChars.Length - 1
            ' Every character is validated before any summing, and any character other than 0 or 1
            ' throws.
            If (aChars(i).ToString() <> "0") AndAlso (aChars(i).ToString() <> "1") Then
                Throw New Exception("输入字符串格式不正确!")
            End If
        Next
        For i As Integer = 0 To aChars.Length - 1

            iCurrBinaryValue = Convert.ToInt32(aChars(i).ToString())
            iIntValue += (iCurrBinaryValue * Convert.ToInt32(Math.Pow(2, aChars.Length - i - 1)))

        Next
        Return iIntValue

    End Function

#End Region


End Class
End Namespace
