''' <summary>
''' Registers the handler of the client's message window (system form 198): a message line's link opens
''' the linked document.
''' </summary>
Public Class B1Console_Message : Inherits B1BusinessConsole

    Public Overrides Function CheckEnvironment() As Boolean
        Return True
    End Function

    Protected Overrides Sub RegisterForms()
        Dim messageForm As New B1Form_Message
    End Sub

    Protected Overrides Sub RegisterMenus()
    End Sub

    Protected Overrides Sub RegisterOthers()
    End Sub

End Class
