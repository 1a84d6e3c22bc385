' Plain event-info holders. A MustInherit base carries the event type and a before/after flag, a
' form variant adds form type, item, column and row, and a menu variant adds a menu ID. All fields
' are set either directly or through the parameterized constructors.
Imports SAPbouiCOM

Namespace B1AddonBase
    Public MustInherit Class B1BaseEventInfo

        Public EventType As BoEventTypes
        Public IsBeforeAction As Boolean

    End Class

    Public Class B1FormEventInfo
        Inherits B1BaseEventInfo

        Public FormType As String
        Public ItemUID As String
        Public Column As String
        Public row As Integer

        Public Sub New()

        End Sub

        ''' <summary>
        ''' colUID is stored in the field named Column. The parameterless constructor leaves every
        ''' field at its default.
        ''' </summary>
        Public Sub New(ByVal IsBeforeAction As Boolean, ByVal FormType As String, ByVal ItemUID As String, ByVal EventType As BoEventTypes, ByVal colUID As String, ByVal row As Integer)
            Me.IsBeforeAction = IsBeforeAction
            Me.IsBeforeAction = IsBeforeAction
            Me.FormType = FormType
            Me.ItemUID = ItemUID
            Me.EventType = EventType
            Me.Column = colUID
            Me.row = row
        End Sub
    End Class

    Public Class B1MenuEventInfo
        Inherits B1BaseEventInfo

        Private _MenuID As String

        Public Sub New()

        End Sub

        Public Sub New(ByVal menuID As String, ByVal IsBeforeAction As Boolean)
            Me.MenuID = menuID
            Me.IsBeforeAction = IsBeforeAction
        End Sub

        ''' <summary>
        ''' MenuID is typed Object but backed by a String field, so any assigned value is converted
        ''' to String and reads return that string.
        ''' </summary>
        Public Property MenuID() As Object
            Get
                Return _MenuID
            End Get
            Set(ByVal value As Object)
                _MenuID = value
            End Set
        End Property
    End Class

End Namespace
