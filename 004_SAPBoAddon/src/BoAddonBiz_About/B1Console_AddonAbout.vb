Namespace BoAddonBiz_About
Public Class B1Console_AddonAbout : Inherits B1BusinessConsole

    ''' <summary>
    ''' Always returns True, so this console loads in any environment.
    ''' </summary>
    Public Overrides Function CheckEnvironment() As Boolean
        Return True
    End Function

    Protected Overrides Sub RegisterForms()
        ' The form and menu objects are created and dropped; only their construction takes place
        ' here.
        Dim aboutForm As New B1Form_AddonAbout
    End Sub

    Protected Overrides Sub RegisterMenus()
        Dim aboutMenus As New B1Menus_AddonAbout
    End Sub

    Protected Overrides Sub RegisterOthers()
    End Sub

End Class
End Namespace
