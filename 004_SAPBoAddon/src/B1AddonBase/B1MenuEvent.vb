' Wraps an SAPbouiCOM.MenuEvent, forwarding BeforeAction, InnerEvent and MenuUID, and adds the
' item, column and row a menu action relates to. Only the second constructor fills those three.
' That constructor takes another B1MenuEvent as the wrapped event, so the forwarded values pass
' through one extra level of wrapping. The new object's AsPart flag starts False whatever the
' source's flag was.
Namespace B1AddonBase
    Public Class B1MenuEvent
        Implements SAPbouiCOM.MenuEvent, IPartFormEvent

        Private _AsPart As Boolean = False

        Dim _MenuEvent As SAPbouiCOM.MenuEvent

        Private _ItemUID As String
        Private _ColUID As String
        Private _Row As Integer

        ''' <summary>
        ''' With this constructor ItemUID and ColUID stay Nothing and Row stays 0.
        ''' </summary>
        Public Sub New(ByVal pVal As SAPbouiCOM.MenuEvent)
            _MenuEvent = pVal
        End Sub
        Public ReadOnly Property AsPart As Boolean Implements IPartFormEvent.AsPart
            Get
                Return _AsPart
            End Get
        End Property
        Public Sub SetAsPart() Implements B1AddonBase.IPartFormEvent.SetAsPart
            _AsPart = True                            '标记为AsPart
        End Sub

        Public ReadOnly Property BeforeAction() As Boolean Implements SAPbouiCOM.MenuEvent.BeforeAction
            Get
                Return _MenuEvent.BeforeAction
            End Get
        End Property
        Public ReadOnly Property InnerEvent() As Boolean Implements SAPbouiCOM.MenuEvent.InnerEvent
            Get
                Return _MenuEvent.InnerEvent
            End Get
        End Property
        Public ReadOnly Property MenuUID() As String Implements SAPbouiCOM.MenuEvent.MenuUID
            Get
                Return _MenuEvent.MenuUID
            End Get
        End Property

        ''' <summary>
        ''' For example, New(w, "mtx", "c1", 3) gives MenuUID, BeforeAction and InnerEvent from w,
        ''' and ItemUID "mtx", ColUID "c1" and Row 3 from the arguments.
        ''' </summary>
        Public Sub New(ByVal pVal As B1MenuEvent, ByVal rcItemUID As String, ByVal rcColUID As String, ByVal rcRow As Integer)
            _MenuEvent = pVal
            Me._ItemUID = rcItemUID
            Me._ColUID = rcColUID
            Me._Row = rcRow
        End Sub
        Public ReadOnly Property ItemUID() As String
            Get
                Return _ItemUID
            End Get
        End Property
        Public ReadOnly Property ColUID() As String
            Get
                Return _ColUID
            End Get
        End Property
        Public ReadOnly Property Row() As Integer
            Get
                Return _Row
            End Get
        End Property
    End Class
End Namespace
