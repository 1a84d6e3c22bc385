' Wraps a choose-from-list event together with the ChooseFromList it came from. It adds three
' add-on options for applying a selection: whether it affects form mode, whether the chosen value
' is filled in automatically, and whether matrix cells are auto-filled too. The read-only
' properties forward each event field straight to the wrapped event on every read. Through
' IPartFormEvent the object can be marked as a part event with SetAsPart. No member clears that
' flag, so it only goes from False to True.
Imports SAPbouiCOM
Namespace B1AddonBase
    Public Class B1ChooseFormList
        Implements IPartFormEvent


        ''' <summary>
        ''' The constructor sets this and nothing else changes it. Every forwarding property reads
        ''' it, so the event passed in must not be Nothing.
        ''' </summary>
        Private _oCFLEvent As SAPbouiCOM.IChooseFromListEvent
        Private _ChooseFromList As SAPbouiCOM.ChooseFromList
        ''' <summary>
        ''' The option defaults are AffectsFormMode and AutoFillValue True and MatrixAutoFillValue
        ''' False. They are only stored here, and any effect comes from callers that read them.
        ''' </summary>
        Private _AffectsFormMode As Boolean = True
        Private _AutoFillValue As Boolean = True
        Private _MatrixAutoFillValue As Boolean = False
        Private _AsPart As Boolean = False

        Public Sub New(ByVal pVal As SAPbouiCOM.IChooseFromListEvent, ByVal ChooseFromList As SAPbouiCOM.ChooseFromList)
            Me._oCFLEvent = pVal
            Me._ChooseFromList = ChooseFromList
        End Sub
        Public ReadOnly Property AsPart As Boolean Implements IPartFormEvent.AsPart
            Get
                Return _AsPart
            End Get
        End Property
        ''' <summary>
        ''' Nothing resets the flag, so once marked the wrapper stays a part event.
        ''' </summary>
        Public Sub SetAsPart() Implements B1AddonBase.IPartFormEvent.SetAsPart
            _AsPart = True                            '标记为AsPart
        End Sub

        Public Property MatrixAutoFillValue() As Boolean
            Get
                Return _MatrixAutoFillValue
            End Get
            Set(ByVal value As Boolean)
                _MatrixAutoFillValue = value
            End Set
        End Property

        Public Property AutoFillValue() As Boolean
            Get
                Return _AutoFillValue
            End Get
            Set(ByVal value As Boolean)
                _AutoFillValue = value
            End Set
        End Property

        Public Property AffectsFormMode() As Boolean
            Get
                Return _AffectsFormMode
            End Get
            Set(ByVal value As Boolean)
                _AffectsFormMode = value
            End Set
        End Property

        Public ReadOnly Property ChooseFormListEvent() As SAPbouiCOM.IChooseFromListEvent
            Get
                Return Me._oCFLEvent
            End Get
        End Property
        ''' <summary>
        ''' Action_Success and ActionSuccess are separate members of the event. Each is forwarded to
        ''' its own counterpart.
        ''' </summary>
        Public ReadOnly Property Action_Success() As Boolean
            Get
                Return _oCFLEvent.Action_Success
            End Get
        End Property
        Public ReadOnly Property ActionSuccess() As Boolean
            Get
                Return _oCFLEvent.ActionSuccess
            End Get
        End Property

        Public ReadOnly Property Before_Action() As Boolean
            Get
                Return _oCFLEvent.Before_Action
            End Get
        End Property

        Public ReadOnly Property BeforeAction() As Boolean
            Get
                Return _oCFLEvent.BeforeAction
            End Get
        End Property

        Public ReadOnly Property CharPressed() As Integer
            Get
                Return _oCFLEvent.CharPressed
            End Get
        End Property

        Public ReadOnly Property ChooseFromListUID() As String
            Get
                Return _oCFLEvent.ChooseFromListUID
            End Get
        End Property

        Public ReadOnly Property ColUID() As String
            Get
                Return _oCFLEvent.ColUID
            End Get
        End Property

        Public ReadOnly Property EventType() As SAPbouiCOM.BoEventTypes
            Get
                Return _oCFLEvent.EventType
            End Get
        End Property

        ''' <summary>
        ''' The event exposes FormMode as a number, so it is cast to BoFormMode here to let callers
        ''' compare against the enum members.
        ''' </summary>
        Public ReadOnly Property FormMode() As SAPbouiCOM.BoFormMode
            Get
                Return CType(_oCFLEvent.FormMode, SAPbouiCOM.BoFormMode)
            End Get
        End Property

        ''' <summary>
        ''' FormType is the numeric form type and FormTypeEx the string form. Both come unchanged
        ''' from the event.
        ''' </summary>
        Public ReadOnly Property FormType() As Integer
            Get
                Return _oCFLEvent.FormType
            End Get
        End Property

        Public ReadOnly Property FormTypeCount() As Integer
            Get
                Return _oCFLEvent.FormTypeCount
            End Get
        End Property

        Public ReadOnly Property FormTypeEx() As String
            Get
                Return _oCFLEvent.FormTypeEx
            End Get
        End Property

        Public ReadOnly Property FormUID() As String
            Get
                Return _oCFLEvent.FormUID
            End Get
        End Property

        Public ReadOnly Property InnerEvent() As Boolean
            Get
                Return _oCFLEvent.InnerEvent
            End Get
        End Property

        Public ReadOnly Property ItemChanged() As Boolean
            Get
                Return _oCFLEvent.ItemChanged
            End Get
        End Property

        Public ReadOnly Property ItemUID() As String
            Get
                Return _oCFLEvent.ItemUID
            End Get
        End Property

        Public ReadOnly Property Modifiers() As SAPbouiCOM.BoModifiersEnum
            Get
                Return _oCFLEvent.Modifiers
            End Get
        End Property

        Public ReadOnly Property PopUpIndicator() As Integer
            Get
                Return _oCFLEvent.PopUpIndicator
            End Get
        End Property

        Public ReadOnly Property Row() As Integer
            Get
                Return _oCFLEvent.Row
            End Get
        End Property

        ''' <summary>
        ''' The DataTable of rows chosen in the list, returned exactly as the wrapped event exposes
        ''' it.
        ''' </summary>
        Public ReadOnly Property SelectedObjects() As SAPbouiCOM.DataTable
            Get
                Return _oCFLEvent.SelectedObjects
            End Get
        End Property

        Public ReadOnly Property ChooseFromList() As SAPbouiCOM.ChooseFromList
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
