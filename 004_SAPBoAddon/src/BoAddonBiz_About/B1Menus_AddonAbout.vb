Namespace BoAddonBiz_About
Public Class B1Menus_AddonAbout : Inherits B1Menu
    Protected Overrides Sub AddMenuItems()

        ' The separator goes to position 7 and the entry to 8 under the same parent "43564", so
        ' the separator sits directly above the entry.
        Me.Menus.AddMenu("PELVIVIO_SYS_ABOUT_SEPERATOR", "-----", SAPbouiCOM.BoMenuType.mt_SEPERATOR, "43564", 7, "")
        Me.Menus.AddMenu("PELVIVIO_SYS_ABOUT", "关于解决方案", SAPbouiCOM.BoMenuType.mt_STRING, "43564", 8, "")

    End Sub
    ''' <summary>
    ''' Ignores the before-action pass; after the menu action it opens the form whose FormType
    ''' B1Form_AddonAbout sets to "PELVIVIO_SYS_ABOUT".
    ''' </summary>
    Private Sub B1Menus_AddonAbout_myMenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean) Handles Me.myMenuEvent

        If pVal.BeforeAction Then
            Exit Sub
        End If

        ''关于...
        If pVal.MenuUID = "PELVIVIO_SYS_ABOUT" Then : ShowForm("PELVIVIO_SYS_ABOUT")
        End If

    End Sub


End Class
End Namespace
