' Wraps an SAPbouiCOM.ContextMenuInfo and implements the same interface by forwarding every member
' to the wrapped instance. This includes its single method, RemoveFromContent. The wrapper can
' therefore be passed wherever the interface is expected.
Namespace B1AddonBase
    Public Class B1ContextMenuInfo
        Implements SAPbouiCOM.ContextMenuInfo

        ''' <summary>
        ''' This is a public field read on every property access, so assigning a different object
        ''' later changes what all the properties return.
        ''' </summary>
        Public eventInfo As SAPbouiCOM.ContextMenuInfo

        Public Sub New(ByVal eventInfo As SAPbouiCOM.ContextMenuInfo)
            Me.eventInfo = eventInfo
        End Sub

        Public ReadOnly Property ActionSuccess() As Boolean Implements SAPbouiCOM.ContextMenuInfo.ActionSuccess
            Get
                Return eventInfo.ActionSuccess
            End Get
        End Property

        Public ReadOnly Property BeforeAction() As Boolean Implements SAPbouiCOM.ContextMenuInfo.BeforeAction
            Get
                Return eventInfo.BeforeAction
            End Get
        End Property

        Public ReadOnly Property ColUID() As String Implements SAPbouiCOM.ContextMenuInfo.ColUID
            Get
                Return eventInfo.ColUID
            End Get
        End Property

        Public ReadOnly Property EventType() As SAPbouiCOM.BoEventTypes Implements SAPbouiCOM.ContextMenuInfo.EventType
            Get
                Return eventInfo.EventType
            End Get
        End Property

        Public ReadOnly Property FormUID() As String Implements SAPbouiCOM.ContextMenuInfo.FormUID
            Get
                Return eventInfo.FormUID
            End Get
        End Property

        Public ReadOnly Property ItemUID() As String Implements SAPbouiCOM.ContextMenuInfo.ItemUID
            Get
                Return eventInfo.ItemUID
            End Get
        End Property

        ''' <summary>
        ''' menuId is handed on unchanged, so its accepted type and meaning are those of the UI API.
        ''' The wrapper adds no checks of its own.
        ''' </summary>
        Public Sub RemoveFromContent(ByVal menuId As Object) Implements SAPbouiCOM.ContextMenuInfo.RemoveFromContent
            eventInfo.RemoveFromContent(menuId)
        End Sub

        ''' <summary>
        ''' Row, ColUID and ItemUID together locate where the context menu was raised, as reported
        ''' by the wrapped object.
        ''' </summary>
        Public ReadOnly Property Row() As Integer Implements SAPbouiCOM.ContextMenuInfo.Row
            Get
                Return eventInfo.Row
            End Get
        End Property
    End Class
End Namespace
