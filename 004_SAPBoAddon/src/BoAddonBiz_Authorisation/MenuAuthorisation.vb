Namespace BoAddonBiz_Authorisation
    ''' <summary>
    ''' The signed-in user's menu rights: a menu whose UID the user's rights set to NONE is not added
    ''' to the client. The rights are read like a form's, with the menu UID as the target.
    ''' </summary>
    Public Class MenuAuthorisation
        Public Shared Function Apply_Authorisation_Menu(ByVal MenuUID As String) As Boolean
            Return FormAuthorisation.getFormAuthorisation(MenuUID).FormAuthorisationType <> auAuthorisationType.NONE
        End Function
    End Class
End Namespace
