' Holds one status bar message type in an object; the field name is spelled MessagType as it
' stands.
Imports SAPbouiCOM

Namespace B1AddonBase
    Public Class B1StatusBarMessageType


        Public MessagType As BoStatusBarMessageType
        Public Sub New(ByVal MessageType As BoStatusBarMessageType)
            Me.MessagType = MessageType
        End Sub
    End Class
End Namespace
