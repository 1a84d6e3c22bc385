' Wraps an SAPbouiCOM.BusinessObjectInfo and exposes it again through the same interface, so the
' wrapper can stand wherever the interface is expected. Each property reads the wrapped object at
' the moment of the call and stores nothing of its own.
Namespace B1AddonBase
    Public Class B1BusinessObjectInfo
        Implements SAPbouiCOM.BusinessObjectInfo

        ''' <summary>
        ''' This is a public field, so callers can reach or replace the wrapped object. Every
        ''' property dereferences it, so it must not be Nothing when a property is read.
        ''' </summary>
        Public BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo

        Public Sub New(ByVal bnsobjInfo As SAPbouiCOM.BusinessObjectInfo)
            Me.BusinessObjectInfo = bnsobjInfo
        End Sub

        ''' <summary>
        ''' Read together, ActionSuccess and BeforeAction tell a handler whether it runs before or
        ''' after the action and, if after, whether the action succeeded.
        ''' </summary>
        Public ReadOnly Property ActionSuccess() As Boolean Implements SAPbouiCOM.BusinessObjectInfo.ActionSuccess
            Get
                Return BusinessObjectInfo.ActionSuccess
            End Get
        End Property

        Public ReadOnly Property BeforeAction() As Boolean Implements SAPbouiCOM.BusinessObjectInfo.BeforeAction
            Get
                Return BusinessObjectInfo.BeforeAction
            End Get
        End Property

        Public ReadOnly Property EventType() As SAPbouiCOM.BoEventTypes Implements SAPbouiCOM.BusinessObjectInfo.EventType
            Get
                Return BusinessObjectInfo.EventType
            End Get
        End Property

        ''' <summary>
        ''' FormTypeEx is the form type as a string, taken from the wrapped object as is.
        ''' </summary>
        Public ReadOnly Property FormTypeEx() As String Implements SAPbouiCOM.BusinessObjectInfo.FormTypeEx
            Get
                Return BusinessObjectInfo.FormTypeEx
            End Get
        End Property

        Public ReadOnly Property FormUID() As String Implements SAPbouiCOM.BusinessObjectInfo.FormUID
            Get
                Return BusinessObjectInfo.FormUID
            End Get
        End Property

        Public ReadOnly Property ObjectKey() As String Implements SAPbouiCOM.BusinessObjectInfo.ObjectKey
            Get
                Return BusinessObjectInfo.ObjectKey
            End Get
        End Property

        Public ReadOnly Property Type() As String Implements SAPbouiCOM.BusinessObjectInfo.Type
            Get
                Return BusinessObjectInfo.Type
            End Get
        End Property
    End Class
End Namespace
