' Numbers DocEntry values for a B1DataTable by adding one to a running current code held in
' _CurrentCode, which RefreshCurrenCode can also move forward.
Namespace B1Data

    Public Class CodeRuleDocEntry
        Inherits CodeRule


        Public Sub New(ByVal table As B1DataTable, ByVal FieldName As String)
            MyBase.New(table, FieldName)

            Me._FieldName = FieldName
        End Sub

        ''' <summary>
        ''' 获取生成的主键。考虑到SAP中docEntry的生成规则是出了Nodo，都是最大docEnty+1；
        ''' 所以DataTable中是无需这样处理的，因为重数据库中数据中取一次即可，每一条新记录只是在其上+1，这样可以实现提交事务一将数据的DocEntry一同核数据库一致。
        ''' 会存在Content一致的情况，但正常逻辑下的数据分析逻辑来说没有太多必要存在。
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function NextCode() As String

            ' With AutoRecordCode on, each call stores the increment and returns it: a current
            ' code of 9 gives 10, and 10 becomes current. With it off, the call returns current +
            ' 1 without storing it, so repeated calls give the same value.
            If AutoRecordCode Then
                _CurrentCode = _CurrentCode + 1
                Return _CurrentCode
            Else
                Return _CurrentCode + 1
            End If
        End Function

        ''' <summary>
        ''' Advances the current code by exactly one, whether AutoRecordCode is on or off.
        ''' </summary>
        Public Overrides Sub RefreshCurrenCode()
            Me._CurrentCode = NextCode()
        End Sub

        ''' <summary>
        ''' Only raises the current code; a Key below it is ignored. Loading keys 5 and then 3
        ''' leaves the current code at 5.
        ''' </summary>
        Public Overrides Sub RefreshCurrenCode(ByVal Key As Object)
            If Me._CurrentCode < Key Then
                Me._CurrentCode = Key
            End If
        End Sub

        Public Overrides Function NextCode(ByVal ParamArray params() As Object) As String
            Return Nothing
        End Function

    End Class
End Namespace
