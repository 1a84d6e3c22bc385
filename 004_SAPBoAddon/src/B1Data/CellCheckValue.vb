Namespace B1Data

    ''' <summary>
    ''' 单元格数据有效性检查，实现为数据录入时，检查数据的有效性，包括有效值、数据长度、取值范围；检查失败，数据不能录入，并返回错误原因
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class CellCheckValue
        Implements ICellCheckValue

        ''' <summary>
        ''' 抽象方法，检查值是否有效
        ''' </summary>
        ''' <param name="row">检查的行，通过row获取其他行的值</param>
        ''' <param name="Value">检查的值，可获取列的其他属性</param>
        ''' <returns>true 或 false</returns>
        ''' <remarks></remarks>
        Public MustOverride Function Check(ByVal row As B1DataRow, ByVal Value As Object) As Boolean Implements ICellCheckValue.Check

        ''' <summary>
        ''' 错误信息
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property [Error]() As String Implements ICellCheckValue.Error
            Get
                ' Holds the reason for the last failed check. It is Nothing when no reason was
                ' recorded.
                Return _Error
            End Get
        End Property

        ''' <summary>
        ''' 构造函数，有具体实现类实现
        ''' </summary>
        ''' <param name="Column">绑定校验方法的当前列</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Column As B1DataColumn)
            ' The column is kept for derived checks. Check also receives the row, so a value can
            ' be validated against other cells of the same row.
            col = Column
        End Sub

#Region "私有成员"
        Private row As B1DataRow
        Private col As B1DataColumn

        ''' <summary>
        ''' 错误信息的存储属性
        ''' </summary>
        ''' <remarks></remarks>
        Protected _Error As String
#End Region

    End Class

End Namespace
