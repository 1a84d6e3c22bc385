' Wraps an SAPbouiCOM.ItemEvent and implements both that interface and IPartFormEvent. One object
' can then go to code expecting the UI API event while also carrying the add-on's part-event flag.
' Each ItemEvent member reads the wrapped event on every call. The only state kept is the wrapped
' reference and the flag, which starts False and is switched to True only by SetAsPart.
Namespace B1AddonBase
    Public Class B1ItemEvent
        Implements SAPbouiCOM.ItemEvent, IPartFormEvent

        ''' <summary>
        ''' Set only by the constructor and never reassigned, so a wrapper always refers to the
        ''' event it was built with.
        ''' </summary>
        Dim _ItemEvent As SAPbouiCOM.ItemEvent
        Dim _AsPart As Boolean = False

        Public Sub New(ByVal pVal As SAPbouiCOM.ItemEvent)
            _ItemEvent = pVal
        End Sub
        ''' <summary>
        ''' Gives callers the underlying UI API object itself rather than the wrapper.
        ''' </summary>
        Public ReadOnly Property ItemEvent() As SAPbouiCOM.ItemEvent
            Get
                Return _ItemEvent
            End Get
        End Property
        Public ReadOnly Property AsPart As Boolean Implements IPartFormEvent.AsPart
            Get
                Return _AsPart
            End Get
        End Property
        ''' <summary>
        ''' Nothing clears the flag, so a marked event stays marked for the wrapper's lifetime.
        ''' </summary>
        Public Sub SetAsPart() Implements B1AddonBase.IPartFormEvent.SetAsPart
            _AsPart = True                            '标记为AsPart
        End Sub

        ''' <summary>
        ''' The interface has both underscore and plain variants of ActionSuccess and BeforeAction.
        ''' Each is forwarded to its own counterpart, so the wrapper reports exactly what the
        ''' wrapped event reports for each one.
        ''' </summary>
        Public ReadOnly Property Action_Success() As Boolean Implements SAPbouiCOM.ItemEvent.Action_Success
            Get
                Return _ItemEvent.Action_Success
            End Get
        End Property
        Public ReadOnly Property ActionSuccess() As Boolean Implements SAPbouiCOM.ItemEvent.ActionSuccess
            Get
                Return _ItemEvent.ActionSuccess()
            End Get
        End Property
        Public ReadOnly Property Before_Action() As Boolean Implements SAPbouiCOM.ItemEvent.Before_Action
            Get
                Return _ItemEvent.Before_Action
            End Get
        End Property
        Public ReadOnly Property BeforeAction() As Boolean Implements SAPbouiCOM.ItemEvent.BeforeAction
            Get
                Return _ItemEvent.BeforeAction
            End Get
        End Property
        ''' <summary>
        ''' CharPressed is the key code as an integer, and Modifiers gives the held modifier keys as
        ''' BoModifiersEnum. Both are forwarded unchanged.
        ''' </summary>
        Public ReadOnly Property CharPressed() As Integer Implements SAPbouiCOM.ItemEvent.CharPressed
            Get
                Return _ItemEvent.CharPressed
            End Get
        End Property
        Public ReadOnly Property ColUID() As String Implements SAPbouiCOM.ItemEvent.ColUID
            Get
                Return _ItemEvent.ColUID
            End Get
        End Property
        Public ReadOnly Property EventType() As SAPbouiCOM.BoEventTypes Implements SAPbouiCOM.ItemEvent.EventType
            Get
                Return _ItemEvent.EventType
            End Get
        End Property
        ''' <summary>
        ''' FormMode is forwarded as a raw integer, as the interface declares it. Compare it against
        ''' the integer values of BoFormMode.
        ''' </summary>
        Public ReadOnly Property FormMode() As Integer Implements SAPbouiCOM.ItemEvent.FormMode
            Get
                Return _ItemEvent.FormMode
            End Get
        End Property
        ''' <summary>
        ''' FormType is the numeric form type and FormTypeEx its string form.
        ''' </summary>
        Public ReadOnly Property FormType() As Integer Implements SAPbouiCOM.ItemEvent.FormType
            Get
                Return _ItemEvent.FormType
            End Get
        End Property
        Public ReadOnly Property FormTypeCount() As Integer Implements SAPbouiCOM.ItemEvent.FormTypeCount
            Get
                Return _ItemEvent.FormTypeCount
            End Get
        End Property
        Public ReadOnly Property FormTypeEx() As String Implements SAPbouiCOM.ItemEvent.FormTypeEx
            Get
                Return _ItemEvent.FormTypeEx
            End Get
        End Property
        Public ReadOnly Property FormUID() As String Implements SAPbouiCOM.ItemEvent.FormUID
            Get
                Return _ItemEvent.FormUID
            End Get
        End Property
        Public ReadOnly Property InnerEvent() As Boolean Implements SAPbouiCOM.ItemEvent.InnerEvent
            Get
                Return _ItemEvent.InnerEvent
            End Get
        End Property
        Public ReadOnly Property ItemChanged() As Boolean Implements SAPbouiCOM.ItemEvent.ItemChanged
            Get
                Return _ItemEvent.ItemChanged
            End Get
        End Property
        Public ReadOnly Property ItemUID() As String Implements SAPbouiCOM.ItemEvent.ItemUID
            Get
                Return _ItemEvent.ItemUID
            End Get
        End Property
        Public ReadOnly Property Modifiers() As SAPbouiCOM.BoModifiersEnum Implements SAPbouiCOM.ItemEvent.Modifiers
            Get
                Return _ItemEvent.Modifiers
            End Get
        End Property
        Public ReadOnly Property PopUpIndicator() As Integer Implements SAPbouiCOM.ItemEvent.PopUpIndicator
            Get
                Return _ItemEvent.PopUpIndicator
            End Get
        End Property
        ''' <summary>
        ''' Row, ColUID and ItemUID together locate the item, column and row the event concerns, as
        ''' the wrapped event reports them.
        ''' </summary>
        Public ReadOnly Property Row() As Integer Implements SAPbouiCOM.ItemEvent.Row
            Get
                Return _ItemEvent.Row
            End Get
        End Property
    End Class
End Namespace
