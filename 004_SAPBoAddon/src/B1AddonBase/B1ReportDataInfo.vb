Imports SAPbouiCOM

Namespace B1AddonBase
    ''' <summary>
    ''' Forwarding wrapper for report data events that adds the part flag.
    ''' </summary>
    Public Class B1ReportDataInfo
        Implements ReportDataInfo, IPartFormEvent

        ''' <summary>
        ''' Starts False and only SetAsPart changes it. No member clears it, so a wrapper stays
        ''' marked once set.
        ''' </summary>
        Private _AsPart As Boolean = False

        ''' <summary>
        ''' Every interface member reads through this public, writable field at call time. Assigning
        ''' another event here redirects all later reads, and if it is Nothing they throw
        ''' NullReferenceException.
        ''' </summary>
        Public eventInfo As ReportDataInfo

        ''' <summary>
        ''' Stores the given event as is, without checking for Nothing and without copying any of
        ''' its values.
        ''' </summary>
        Public Sub New(ByVal eventInfo As ReportDataInfo)
            Me.eventInfo = eventInfo
        End Sub
        Public ReadOnly Property AsPart As Boolean Implements IPartFormEvent.AsPart
            Get
                Return _AsPart
            End Get
        End Property
        ''' <summary>
        ''' Calling it again has no further effect, since the flag only ever moves to True.
        ''' </summary>
        Public Sub SetAsPart() Implements B1AddonBase.IPartFormEvent.SetAsPart
            _AsPart = True                            '标记为AsPart
        End Sub

        ''' <summary>
        ''' None of the properties cache a value. Each read asks the wrapped event again, so results
        ''' follow that object's current state.
        ''' </summary>
        Public ReadOnly Property ActionSuccess() As Boolean Implements ReportDataInfo.ActionSuccess
            Get
                Return eventInfo.ActionSuccess
            End Get
        End Property

        Public ReadOnly Property BeforeAction() As Boolean Implements ReportDataInfo.BeforeAction
            Get
                Return eventInfo.BeforeAction
            End Get
        End Property

        Public ReadOnly Property ColUID() As String Implements ReportDataInfo.ColUID
            Get
                Return eventInfo.ColUID
            End Get
        End Property

        Public ReadOnly Property EventType() As BoEventTypes Implements ReportDataInfo.EventType
            Get
                Return eventInfo.EventType
            End Get
        End Property

        Public ReadOnly Property FormUID() As String Implements ReportDataInfo.FormUID
            Get
                Return eventInfo.FormUID
            End Get
        End Property

        ''' <summary>
        ''' The count comes straight from the wrapped event, and the wrapper adds no paging logic of
        ''' its own.
        ''' </summary>
        Public Function GetPageCount() As Integer Implements ReportDataInfo.GetPageCount
            Return eventInfo.GetPageCount
        End Function

        ''' <summary>
        ''' These optional defaults are what callers get through the wrapper: page 0, one page, no
        ''' properties. All three are passed on explicitly, so the wrapped object's own defaults
        ''' never apply.
        ''' </summary>
        Public Function GetReportData(Optional ByVal lPageNum As Integer = 0, Optional ByVal lNumOfPages As Integer = 1, Optional ByVal bWithProperties As Boolean = False) As String Implements ReportDataInfo.GetReportData
            ' A call such as GetReportData(2) reaches the wrapped event as (2, 1, False), because
            ' the two omitted arguments take this method's defaults.
            Return eventInfo.GetReportData(lPageNum, lNumOfPages, bWithProperties)
        End Function

        ''' <summary>
        ''' The size is forwarded unchanged, so its unit and meaning are those of the wrapped event.
        ''' </summary>
        Public Function GetReportSize() As Integer Implements ReportDataInfo.GetReportSize
            Return eventInfo.GetReportSize()
        End Function

        Public ReadOnly Property ItemUID() As String Implements ReportDataInfo.ItemUID
            Get
                Return eventInfo.ItemUID
            End Get
        End Property

        ''' <summary>
        ''' Registration happens on the wrapped event, and the wrapper keeps no record of it.
        ''' </summary>
        Public Sub RegisterForReport(ByVal bWithProperties As Boolean) Implements ReportDataInfo.RegisterForReport
            eventInfo.RegisterForReport(bWithProperties)
        End Sub

        Public ReadOnly Property ReportCode() As String Implements ReportDataInfo.ReportCode
            Get
                Return eventInfo.ReportCode
            End Get
        End Property

        Public ReadOnly Property ReportTemplate() As String Implements ReportDataInfo.ReportTemplate
            Get
                Return eventInfo.ReportTemplate
            End Get
        End Property

        ''' <summary>
        ''' The row is passed through unchanged, and the wrapper adds no range check on it.
        ''' </summary>
        Public ReadOnly Property Row() As Integer Implements ReportDataInfo.Row
            Get
                Return eventInfo.Row
            End Get
        End Property
    End Class
End Namespace
