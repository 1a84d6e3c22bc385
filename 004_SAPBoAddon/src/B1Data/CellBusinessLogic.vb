' Gives column-bound business logic a common base. Derived classes implement DoLogic for a
' B1DataRow and report problems by setting the protected _Error, which callers read through Error.
' Callers set or check the Rollback flag.
Namespace B1Data

    ''' <summary>
    ''' 抽象类，B1业务逻辑，常用于计算列
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class CellBusinessLogic
        Implements ICellBusinessLogic

        Public Sub New(ByVal Column As B1DataColumn)
            col = Column
        End Sub

        ''' <summary>
        ''' 根据业务规则处理列的值。由派生类具体实现。计算列之含有的属性，一般存储在计算列行中。
        ''' 计算列具体作用的行，在派生类中定义。这样提供了极大的灵活性。
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function DoLogic(ByVal row As B1DataRow) As Boolean Implements ICellBusinessLogic.DoLogic

        ''' <summary>
        ''' 是否回退
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Rollback() As Boolean Implements ICellBusinessLogic.Rollback
            Get
                Return _rollback
            End Get
            Set(ByVal value As Boolean)
                ' Rollback is a plain flag; nothing in this class acts on it.
                _rollback = value
            End Set
        End Property

        ''' <summary>
        ''' 错误信息
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property [Error]() As String Implements ICellBusinessLogic.Error
            Get
                Return _Error
            End Get
        End Property

#Region "私有成员"

        ''' <summary>
        ''' The constructor stores this column, but it is private, so derived classes cannot read it
        ''' and must work from the row passed to DoLogic.
        ''' </summary>
        Private col As B1DataColumn

        ''' <summary>
        ''' 记录错误信息
        ''' </summary>
        ''' <remarks></remarks>
        Protected _Error As String
        ''' <summary>
        ''' 是否回退
        ''' </summary>
        ''' <remarks></remarks>
        Private _rollback As Boolean
#End Region

    End Class

End Namespace
