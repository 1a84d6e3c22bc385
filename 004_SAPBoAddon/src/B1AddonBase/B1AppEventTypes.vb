' Wraps one SAPbouiCOM application event type value in an object.
Namespace B1AddonBase
    Public Class B1AppEventTypes

        Public EventType As SAPbouiCOM.BoAppEventTypes
        Public Sub New(ByVal EventType As SAPbouiCOM.BoAppEventTypes)
            Me.EventType = EventType
        End Sub

    End Class


End Namespace
