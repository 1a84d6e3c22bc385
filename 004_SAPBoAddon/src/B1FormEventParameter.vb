''' <summary>
''' Defines two payloads for the add-on event mechanism: B1FormEvent is an AddonEvent carrying a
''' read-only item edit mode fixed at construction, and B1FormInitializePar is an
''' AddonEventParameter bundling the parent form UID, a key value, the call type and an untyped
''' extra object.
''' </summary>
Public Class B1FormEvent
    Inherits B1AddonBase.AddonEvent

    Public Sub New()

    End Sub

    Public Sub New(ByVal fmItemEditMode As frmItemEditMode)

        _ItemEditMode = fmItemEditMode

    End Sub

    Private _ItemEditMode As SAPBoAddon.frmItemEditMode
    Public ReadOnly Property ItemEditMode() As SAPBoAddon.frmItemEditMode
        Get
            Return _ItemEditMode
        End Get
    End Property
End Class


Public Class B1FormInitializePar
    Implements B1AddonBase.AddonEventParameter

    Public Sub New()

    End Sub

    Public Property FatherFormUID As String
    Public Property KeyValue As String
    Public Property CallType As B1FormCallType

    Private _parObject As Object

    Public Property parObject() As Object
        Get
            Return _parObject
        End Get
        Set(ByVal value As Object)
            _parObject = value
        End Set
    End Property
End Class
