Namespace B1Data
    ''' <summary>
    ''' The user-table data layer's contracts, as its classes implement them.
    ''' </summary>
    Public Interface IB1DataTable
        ''' <summary>
        ''' getTableType is a Sub and returns nothing; TableType is where an implementer exposes the
        ''' table's type as the DI API's BoUTBTableType.
        ''' </summary>
        Sub getTableType()
        ReadOnly Property TableType() As SAPbobsCOM.BoUTBTableType
    End Interface

    Public Interface IB1DataColumn
    End Interface

    Public Interface IB1DataRow
        ''' <summary>
        ''' All three overloads are Default, so row(x) picks one by the argument's type: an Integer
        ''' reads by position, a String by column name, and a B1DataColumn by the column itself.
        ''' </summary>
        Default Property Item(columnIndex As Integer) As Object
        Default Property Item(columnName As String) As Object
        Default Property Item(column As B1DataColumn) As Object
    End Interface

    Public Interface ICodeRule
        Function NextCode() As String
        ''' <summary>
        ''' When NextCode is called with no arguments, VB binds to the plain overload above, because
        ''' it does not need the ParamArray expanded.
        ''' </summary>
        Function NextCode(ByVal ParamArray params() As Object) As String
        Sub RefreshCurrenCode(ByVal Key As Object)
        Property AutoRecordCode() As Boolean
        ReadOnly Property CurrentCode() As String
        ReadOnly Property FieldName() As String
        Property BackPart() As String
        Property ForePart() As String
    End Interface

    ''' <summary>
    ''' Both cell hooks receive the row being worked on, and each reports through its Boolean result
    ''' and a read-only Error text.
    ''' </summary>
    Public Interface ICellBusinessLogic
        Function DoLogic(ByVal row As B1DataRow) As Boolean
        Property Rollback() As Boolean
        ReadOnly Property [Error]() As String
    End Interface

    Public Interface ICellCheckValue
        Function Check(ByVal row As B1DataRow, ByVal Value As Object) As Boolean
        ReadOnly Property [Error]() As String
    End Interface

    Public Interface IPrimaryKeyValue
    End Interface

    Public Interface IDependents
        Sub GO(ByVal MasterRow As B1DataRow)
        ''' <summary>
        ''' Add takes the class Dependent, not the IDependent interface.
        ''' </summary>
        Sub Add(Dependent As Dependent)
    End Interface

    Public Interface IDependent
    End Interface
End Namespace
