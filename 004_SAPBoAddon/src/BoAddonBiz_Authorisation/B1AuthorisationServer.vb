Namespace BoAddonBiz_Authorisation
''' <summary>
''' Applies form and menu authorisation by handling the add-on's AddonEvent. It can veto saves and
''' menu additions before they happen, and it hides or locks items after a form loads.
''' </summary>
Public Class B1AuthorisationServer

#Region "private property"
    Private WithEvents SBOAddon As B1AddonBase.AddonBase
#End Region

#Region "只有一个实例"
    Private Shared _B1Authorisation As B1AuthorisationServer
    ''' <summary>
    ''' The first call creates the single instance, and later calls return it. This call is also
    ''' what subscribes the handler, since the constructor wires the WithEvents field.
    ''' </summary>
    Public Shared Function CreateInstance() As B1AuthorisationServer
        If _B1Authorisation Is Nothing Then
            _B1Authorisation = New B1AuthorisationServer()
            Return _B1Authorisation
        Else
            Return _B1Authorisation
        End If
    End Function
#End Region

#Region "构造"

    Private Sub New()
        ' Assigning the WithEvents field attaches SBOAddon_AddonEvent to the AddonEvent of
        ' Addon.SBOAddOn.
        Me.SBOAddon = Addon.SBOAddOn
    End Sub

#End Region


#Region "Addon events"

    ''' <summary>
    ''' Before-events set BubbleEvent from the authorisation result for data saves and menu
    ''' additions. After-events apply item authorisation only when the form load succeeded.
    ''' </summary>
    Private Sub SBOAddon_AddonEvent(ByVal pVal As B1AddonBase.AddonEvent, ByRef BubbleEvent As Boolean) Handles SBOAddon.AddonEvent

        Try

            If pVal.BeforeEvent Then
                If pVal.BaseEventType = B1AddonBase.EnumBaseEventType.et_FormDataSave Then
                    BubbleEvent = FormDataAuthorisation(pVal.FormType)
                End If
                If pVal.BaseEventType = B1AddonBase.EnumBaseEventType.et_MenuAddToB1 Then
                    '菜单id是各个条件的sql的主键，完全的动态菜单
                    BubbleEvent = MenuAuthorisation.Apply_Authorisation_Menu(pVal.MenuUID)
                End If

            Else

                If pVal.BaseEventType = B1AddonBase.EnumBaseEventType.et_FormLoad AndAlso pVal.ActionSucess Then
                    InitializeFormAuthorisation(pVal.FormUID, pVal.FormType)
                End If

            End If

        Catch ex As Exception
            ' Errors, including those from InitializeFormAuthorisation, are shown on the status
            ' bar and swallowed, so BubbleEvent keeps the value it had when the exception
            ' occurred.
            SBOAddon.StatusBarMessage(ex.Message & " by B1AuthorisationServer.", SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)

        End Try
    End Sub

#End Region

#Region "formload authorisation"
    ''' <summary>
    ''' Finds the loaded form, looks up its FormAuthorisation by form type, hides the items listed
    ''' as no access and disables the read-only ones. A missing form, for example UID "F_5", raises
    ''' "form [F_5] not exists.".
    ''' </summary>
    Private Sub InitializeFormAuthorisation(ByVal formUID As String, ByVal FormType As String)

        Try
            Dim oform As SAPbouiCOM.Form
            Try
                oform = SBOAddon.SBOApp.Forms.Item(formUID)
            Catch ex As Exception
                Throw New Exception("form [%0] not exists.".Replace("%0", formUID))
            End Try

            '取得表单的授权信息
            Dim formAuth As FormAuthorisation = FormAuthorisation.getFormAuthorisation(FormType)

            '将不可见的item设为不可见
            B1Assistant.Item.SetVisible(oform, formAuth.ItemAuthorisation_None, False)
            '将只读的item设置为只读
            B1Assistant.Item.SetEnabled(oform, formAuth.ItemAuthorisation_ReadOnly, False)


        Catch ex As Exception
            Throw ex
        End Try


    End Sub
#End Region

#Region "form data authorisation"

    ''' <summary>
    ''' 控制form的数据操作权限
    ''' </summary>
    ''' <param name="FormType"></param>
    ''' <returns>catch exception false</returns>
    ''' <remarks></remarks>
    Private Function FormDataAuthorisation(ByVal FormType As String)

        ' Returns False for a READ authorisation and True for any other type, so saving is allowed
        ' unless the form is read-only. Declared without a return type, the function returns
        ' Object, which is converted to Boolean when assigned to BubbleEvent.
        Try
            '取得表单的授权信息
            Dim formAuth As FormAuthorisation = FormAuthorisation.getFormAuthorisation(FormType)

            If formAuth.FormAuthorisationType = auAuthorisationType.READ Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

    Private Function GetActiveForm() As SAPbouiCOM.Form

        Try
            ' Returns the application's active form, or Nothing if that call throws.
            Return SBOAddon.SBOApp.Forms.ActiveForm
        Catch ex As Exception
            Return Nothing
        End Try


    End Function

End Class
End Namespace
