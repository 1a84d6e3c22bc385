' Declares the authorisation target form. It sets the form type and the embedded .srf resource,
' and it turns off automatic fetching of the object's next number. The save check always passes,
' and mode changes and initialisation do nothing.
Namespace BoAddonBiz_Authorisation
    Public Class B1Form_AU_TARGET
        Inherits B1Form

        Public Sub New()
        End Sub

        Protected Overrides Function BeforeSaveCheckFormData() As Boolean
            Return True
        End Function

        Protected Overrides Sub FormInfoSetting(ByVal FormSetting As B1FormSetting)
            Me.FormSetting.FormType = "PELVIVIO_AU_TARGET"
            Me.FormSetting.FormFileName = "PELVIVIO_AU_TARGETForm.srf"
            Me.FormSetting.FormFileIsResource = True
            Me.FormSetting.AutoGetObjectNextNumber = False
        End Sub

        Protected Overrides Sub FormEditModeChange(ByVal frmEditMode As frmItemEditMode)

        End Sub

        Protected Overrides Sub InitializeForm(ByVal InitPar As B1FormInitializePar)

        End Sub
    End Class
End Namespace
