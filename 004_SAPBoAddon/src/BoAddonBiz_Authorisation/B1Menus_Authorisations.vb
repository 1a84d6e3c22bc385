' Adds an authorisation popup under menu 43521 with two entries. After a click completes, it opens
' the matching form: the settings entry opens form type PELVIVIO_AU_AUTS, which
' B1Form_AU_Authorisation declares, and the object entry opens the target form.
Namespace BoAddonBiz_Authorisation
    Public Class B1Menus_Authorisations
        Inherits B1Menu

        Protected Overrides Sub AddMenuItems()
            Me.Menus.AddMenu("PELVIVIO_Setting_Authorise", "AddOn_权限设置", SAPbouiCOM.BoMenuType.mt_POPUP, "43521", -1, "")
            Me.Menus.AddMenu("PELVIVIO_AU_AuTarget", "权限对象", SAPbouiCOM.BoMenuType.mt_STRING, "PELVIVIO_Setting_Authorise", -1, "")
            Me.Menus.AddMenu("PELVIVIO_AU_Authorise", "权限设置", SAPbouiCOM.BoMenuType.mt_STRING, "PELVIVIO_Setting_Authorise", -1, "")
        End Sub

#Region "ADO_MenuEvent_HeandlerRegister_PlaceHere"
        Private Sub adoMenus_Authorisations_myMenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean) Handles Me.myMenuEvent
            ' Reacts only after the click is processed, so the before-action phase is left
            ' unchanged.
            If pVal.BeforeAction = False Then
                If pVal.MenuUID = "PELVIVIO_AU_Authorise" Then
                    ShowForm("PELVIVIO_AU_AUTS")
                End If
                If pVal.MenuUID = "PELVIVIO_AU_AuTarget" Then
                    ShowForm("PELVIVIO_AU_TARGET")
                End If
            End If
        End Sub
#End Region
    End Class
End Namespace
