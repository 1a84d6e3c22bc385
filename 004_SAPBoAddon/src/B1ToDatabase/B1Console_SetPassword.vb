Namespace B1ToDatabase
Public Class B1Console_SetPassword : Inherits B1BusinessConsole

    ''' <summary>
    ''' Returns True with no checks, so nothing in the environment stops this console from loading.
    ''' </summary>
    Public Overrides Function CheckEnvironment() As Boolean

        Return True

    End Function

    Protected Overrides Sub RegisterForms()
        ' The new form object is neither stored nor returned; only its construction happens here,
        ' and the menu override does the same.
        Dim dowform As New B1Form_SetPassword
    End Sub

    Protected Overrides Sub RegisterMenus()

        Dim dowmenu As New B1Menu_SetPassword

    End Sub

    Protected Overrides Sub RegisterOthers()

    End Sub


End Class
End Namespace
