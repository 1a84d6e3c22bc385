' Converts the client's date and hhmm-integer time pairs into DateTime values and measures the
' time between two of them. The four-argument ComputeDateDuration adds the hhmm times onto the
' dates and then calls the two-argument overload. That overload picks the unit. GetDateTime builds
' one DateTime from yyyyMMdd text and hhmm text.
Imports System

Namespace B1Assistant
''' <summary>
''' 时间模块
''' </summary>
''' <remarks></remarks>
Public Class Time
    ''' <summary>
    ''' SBO中的时间处理
    ''' </summary>
    ''' <param name="fromDate">开始日期</param>
    ''' <param name="fromTime">开始时间</param>
    ''' <param name="toDate">截止日期</param>
    ''' <param name="toTime">截止时间</param>
    ''' <param name="DurationUnit">设置返回值单位</param>
    ''' <returns>返回开始时间和截止时间之间的间隔 根据DurationUnit 返回不同单位的值：H：小时 M：分钟 D：天</returns>
    ''' <remarks>sbo的日期和时间处理函数:b1wizard.Systm.ComputeDateDuration ，ComputeDateDuration函数适用于计算大部分sbo里面出现的时间及其间隔</remarks>
    Public Shared Function ComputeDateDuration(ByVal fromDate As DateTime, ByVal fromTime As Integer, ByVal toDate As DateTime, ByVal toTime As Integer, ByVal DurationUnit As String) As Double

        'ComputeDateDuration 函数需要代入年月日周时分秒的DateTime，时间参数是表示分钟数转换（4位整数0900表示09点0分）
        'fromTime 表示的时间分钟数转换
        Dim fromHour As Integer = fromTime \ 100
        ' 930 splits into 9 hours and 30 minutes. fromDate is assumed to be at midnight, since the
        ' time is added to whatever it already holds.
        Dim fromMin As Integer = fromTime - fromHour * 100
        'fromdate 只用于获取年月日
        fromDate = fromDate.AddHours(fromHour)
        fromDate = fromDate.AddMinutes(fromMin)
        'totime 表示的时间分钟数转换
        Dim toHour As Integer = toTime \ 100
        Dim toMin As Integer = toTime - toHour * 100
        'todate 只用于获取年月日
        toDate = toDate.AddHours(toHour)
        toDate = toDate.AddMinutes(toMin)

        ' Delegates to the overload below once both ends carry their time of day.
        ComputeDateDuration = ComputeDateDuration(fromDate, toDate, DurationUnit)

    End Function

    ' Returns the Date duration of the documents
    Public Shared Function ComputeDateDuration(ByVal fromDate As System.DateTime, ByVal toDate As System.DateTime, ByVal DurationUnit As String) As Double
        Dim startDate, endDate As DateTime
        Dim ts As TimeSpan
        Dim duration As Double = 0.0

        startDate = CDate(fromDate)
        endDate = CDate(toDate)

        ' Comparing a DateTime with Nothing tests for DateTime.MinValue, so an unset end point
        ' gives 0.
        If startDate = Nothing Then Return 0
        If fromDate = Nothing Then Return 0
        If toDate = Nothing Then Return 0
        If endDate = Nothing Then Return 0

        ts = endDate.Subtract(startDate)
        Select Case DurationUnit
            Case "H"
                duration = ts.TotalHours ' Duration between 2 dates in Hours
                Return duration
            Case "M"
                duration = ts.TotalMinutes ' Duration between 2 dates in Minutes
                Return duration
            Case "D"
                ' One day is added, so two identical moments give 1. A 12-hour span gives 1.5.
                duration = ts.TotalDays + 1 ' Duration between 2 dates in Days
                Return duration
        End Select

        ' Any unit other than "H", "M" or "D" (case-sensitive) gives 0.
        Return 0
    End Function

    ''' <summary>
    ''' 获取SBO表的Date时间格式
    ''' </summary>
    ''' <param name="DateString">SBO的date字段</param>
    ''' <param name="TimeString">SBO的time字段，int，表示分钟数，如： 9点0分 表示为 0900的 int</param>
    ''' <returns>系统DateTime格式</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateTime(ByVal DateString As String, ByVal TimeString As String) As DateTime

        Dim TheDateTime As DateTime
        Dim TheYear As String
        Dim TheMonth As String
        Dim TheDay As String

        TheDateTime = DateTime.MinValue
        ' Only 8-character text is parsed as a date. Any other length leaves DateTime.MinValue, so
        ' only the time is applied.
        If DateString.Length = 8 Then
            TheYear = DateString.Substring(0, 4)
            TheMonth = DateString.Substring(4, 2)
            TheDay = DateString.Substring(6, 2)
            ' Rebuilt as year-month-day text and parsed with the current culture. Invalid digits
            ' throw here, because this part is outside the Try.
            TheDateTime = Convert.ToDateTime(String.Format("{0}-{1}-{2}", TheYear, TheMonth, TheDay))
        End If

        Dim Hours As Integer
        Dim Minutes As Integer
        Dim Time As Integer
        Try
            Time = Convert.ToInt32(TimeString)
            ' "1745" gives 17 hours and 45 minutes. Text that is not a number falls to the Catch
            ' and adds no time.
            Hours = CInt(Math.Floor(CDbl(Time / 100)))
            Minutes = Time - Hours * 100
        Catch exc As Exception
            Hours = 0
            Minutes = 0
        End Try
        TheDateTime = TheDateTime.AddHours(Hours)
        TheDateTime = TheDateTime.AddMinutes(Minutes)

        Return (TheDateTime)
    End Function

End Class
End Namespace
