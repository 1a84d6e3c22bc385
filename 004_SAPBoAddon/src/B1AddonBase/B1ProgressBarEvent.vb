' Wraps an SAPbouiCOM.ProgressBarEvent, forwarding ActionSuccess, BeforeAction and the
' progress-bar event type. It also carries the add-on's AsPart flag, which starts False and
' becomes True after SetAsPart.
Imports SAPbouiCOM

Namespace B1AddonBase
    Public Class B1ProgressBarEvent
        Implements SAPbouiCOM.ProgressBarEvent, IPartFormEvent

        Private _AsPart As Boolean = False

        ''' <summary>
        ''' This public field is set by the constructor, and the properties read it on every access.
        ''' </summary>
        Public ProgressBarEvent As SAPbouiCOM.ProgressBarEvent
        Public ReadOnly Property AsPart As Boolean Implements IPartFormEvent.AsPart
            Get
                Return _AsPart
            End Get
        End Property
        Public Sub SetAsPart() Implements B1AddonBase.IPartFormEvent.SetAsPart
            _AsPart = True                            '标记为AsPart
        End Sub

        Public Sub New(ByVal pVal As SAPbouiCOM.ProgressBarEvent)
            ProgressBarEvent = pVal
        End Sub

        Public ReadOnly Property ActionSuccess() As Boolean Implements SAPbouiCOM.ProgressBarEvent.ActionSuccess
            Get
                Return ProgressBarEvent.ActionSuccess
            End Get
        End Property

        Public ReadOnly Property BeforeAction() As Boolean Implements SAPbouiCOM.ProgressBarEvent.BeforeAction
            Get
                Return ProgressBarEvent.BeforeAction
            End Get
        End Property

        ''' <summary>
        ''' The type here is BoProgressBarEventTypes, not the BoEventTypes used by the other
        ''' wrappers.
        ''' </summary>
        Public ReadOnly Property EventType() As BoProgressBarEventTypes Implements SAPbouiCOM.ProgressBarEvent.EventType
            Get
                Return ProgressBarEvent.EventType
            End Get
        End Property
    End Class
End Namespace
