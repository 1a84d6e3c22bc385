' Wraps an SAPbouiCOM.PrintEventInfo and implements both that interface and IPartFormEvent. The
' properties forward to the wrapped event on each read, and MarkAsPrinted forwards the one action
' call. The wrapper keeps only the reference and the AsPart flag, which starts False and becomes
' True after SetAsPart, with nothing to reset it.
Imports SAPbouiCOM

Namespace B1AddonBase
    Public Class B1PrintEventInfo
        Implements PrintEventInfo, IPartFormEvent

        Private _AsPart As Boolean = False

        ''' <summary>
        ''' This is a public field, so callers can reach or replace the wrapped event. Every member
        ''' reads it at call time.
        ''' </summary>
        Public eventInfo As PrintEventInfo

        Public Sub New(ByVal eventInfo As PrintEventInfo)
            Me.eventInfo = eventInfo
        End Sub
        Public ReadOnly Property AsPart As Boolean Implements IPartFormEvent.AsPart
            Get
                Return _AsPart
            End Get
        End Property
        Public Sub SetAsPart() Implements B1AddonBase.IPartFormEvent.SetAsPart
            _AsPart = True                            '标记为AsPart
        End Sub


        Public ReadOnly Property ActionSuccess() As Boolean Implements PrintEventInfo.ActionSuccess
            Get
                Return eventInfo.ActionSuccess
            End Get
        End Property

        Public ReadOnly Property BeforeAction() As Boolean Implements PrintEventInfo.BeforeAction
            Get
                Return eventInfo.BeforeAction
            End Get
        End Property

        Public ReadOnly Property ColUID() As String Implements PrintEventInfo.ColUID
            Get
                Return eventInfo.ColUID
            End Get
        End Property

        ''' <summary>
        ''' DraftDoc reports whether the document being printed is a draft.
        ''' </summary>
        Public ReadOnly Property DraftDoc() As Boolean Implements PrintEventInfo.DraftDoc
            Get
                Return eventInfo.DraftDoc
            End Get
        End Property

        Public ReadOnly Property EventType() As BoEventTypes Implements PrintEventInfo.EventType
            Get
                Return eventInfo.EventType
            End Get
        End Property

        Public ReadOnly Property FormUID() As String Implements PrintEventInfo.FormUID
            Get
                Return eventInfo.FormUID
            End Get
        End Property

        Public ReadOnly Property ItemUID() As String Implements PrintEventInfo.ItemUID
            Get
                Return eventInfo.ItemUID
            End Get
        End Property

        ''' <summary>
        ''' The call is forwarded to the wrapped event. The wrapper keeps no Printed state of its
        ''' own, so Printed afterwards returns whatever the wrapped event then reports.
        ''' </summary>
        Public Sub MarkAsPrinted() Implements PrintEventInfo.MarkAsPrinted
            eventInfo.MarkAsPrinted()
        End Sub

        ''' <summary>
        ''' NumberOfCopies, ReportCode, ReportTemplate and WithPrinterPreferences describe the
        ''' requested print job and come unchanged from the wrapped event.
        ''' </summary>
        Public ReadOnly Property NumberOfCopies() As Integer Implements PrintEventInfo.NumberOfCopies
            Get
                Return eventInfo.NumberOfCopies
            End Get
        End Property

        Public ReadOnly Property Printed() As Boolean Implements PrintEventInfo.Printed
            Get
                Return eventInfo.Printed
            End Get
        End Property

        ''' <summary>
        ''' PrintEventType gives the print-specific kind as BoPrintEventTypes, while EventType stays
        ''' the general BoEventTypes value.
        ''' </summary>
        Public ReadOnly Property PrintEventType() As BoPrintEventTypes Implements PrintEventInfo.PrintEventType
            Get
                Return eventInfo.PrintEventType
            End Get
        End Property

        Public ReadOnly Property ReportCode() As String Implements PrintEventInfo.ReportCode
            Get
                Return eventInfo.ReportCode
            End Get
        End Property

        Public ReadOnly Property ReportTemplate() As String Implements PrintEventInfo.ReportTemplate
            Get
                Return eventInfo.ReportTemplate
            End Get
        End Property

        Public ReadOnly Property Row() As Integer Implements PrintEventInfo.Row
            Get
                Return eventInfo.Row
            End Get
        End Property

        Public ReadOnly Property WithPrinterPreferences() As Boolean Implements PrintEventInfo.WithPrinterPreferences
            Get
                Return eventInfo.WithPrinterPreferences
            End Get
        End Property
    End Class
End Namespace
