Namespace BoAddonBiz_About
Public Class B1Form_AddonAbout : Inherits B1Form

#Region "Com Objects"
#End Region


#Region "Fields"
#End Region


#Region "Private Const"
#End Region


#Region "Overload"

    Protected Overrides Function BeforeSaveCheckFormData() As Boolean

    End Function

    Protected Overrides Sub FormEditModeChange(ByVal frmEditMode As frmItemEditMode)

    End Sub

    Protected Overrides Sub FormInfoSetting(ByVal FormSetting As B1FormSetting)
        With Me.FormSetting
            ' FormType must equal the "PELVIVIO_SYS_ABOUT" string the menu passes to ShowForm, and
            ' MaxOpenCount is set to 1 for this form.
            .FormType = "PELVIVIO_SYS_ABOUT" : .FormFileName = "PELVIVIO_SYS_ABOUTForm.srf" : .FormFileIsResource = True : .MaxOpenCount = 1
        End With
    End Sub

    ''' <summary>
    ''' Fills the about form's data sources from the application's assembly information and the
    ''' add-on registration flag. Each data source name has to exist on the loaded form.
    ''' </summary>
    Protected Overrides Sub InitializeForm(ByVal InitPar As B1FormInitializePar)

        Try
            '主窗体信息
            Dim ds_ProductName As SAPbouiCOM.UserDataSource = Me.CurrentForm.DataSources.UserDataSources.Item("Name")
            Dim ds_Version As SAPbouiCOM.UserDataSource = Me.CurrentForm.DataSources.UserDataSources.Item("Version")
            Dim ds_logoPath As SAPbouiCOM.UserDataSource = Me.CurrentForm.DataSources.UserDataSources.Item("LogoPath")
            Dim ds_Solution As SAPbouiCOM.UserDataSource = Me.CurrentForm.DataSources.UserDataSources.Item("Solution")
            Dim ds_Status As SAPbouiCOM.UserDataSource = Me.CurrentForm.DataSources.UserDataSources.Item("Status")
            Dim ds_Partner As SAPbouiCOM.UserDataSource = Me.CurrentForm.DataSources.UserDataSources.Item("Partner")
            Dim ds_cpr As SAPbouiCOM.UserDataSource = Me.CurrentForm.DataSources.UserDataSources.Item("Copyright")
            ds_ProductName.ValueEx = My.Application.Info.ProductName
            ds_Solution.ValueEx = My.Application.Info.Title
            ds_Version.ValueEx = My.Application.Info.Version.ToString()
            ds_cpr.ValueEx = My.Application.Info.Copyright.ToString
            ' Both image paths are built as strings from the executable folder; whether the files
            ' exist is not checked here.
            ds_logoPath.ValueEx = Application.StartupPath + "\Resource\About.bmp"
            ds_Partner.ValueEx = Application.StartupPath + "\Resource\Partner.bmp"

            ' Status shows Addon.AuthStrYES when Addon.RegInfo is true and Addon.AuthStrNO
            ' otherwise.
            If Addon.RegInfo Then
                ds_Status.ValueEx = Addon.AuthStrYES
            Else
                ds_Status.ValueEx = Addon.AuthStrNO
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub



#End Region


End Class
End Namespace
