' Wraps an ADO.NET DataRow, converts implicitly to and from it, and routes every cell write
' through the column's check, business logic and dependents. It also renders the row as an INSERT
' statement from its row state and column types, quoting each value according to the column's data
' type.
Imports System.Data
Imports SAPBoAddon.B1Data.B1WinForms

Namespace B1Data
Public Class B1DataRow
    Implements SAPBoAddon.B1Data.IB1DataRow

    Private dataRow As DataRow

    Public ReadOnly Property B1Table As B1DataTable
        Get
            Return CType(dataRow.Table, B1DataTable)
        End Get
    End Property

    ''' <summary>
    ''' Each conversion builds a new wrapper around the same DataRow, so two wrappers of one row are
    ''' separate objects.
    ''' </summary>
    Public Shared Widening Operator CType(dataRow As DataRow) As B1DataRow
        Dim row As New B1DataRow
        row.dataRow = dataRow
        Return row
    End Operator

    Public Shared Widening Operator CType(item As B1DataRow) As DataRow
        Return item.dataRow
    End Operator


#Region "获取行SQL"

    Private _sql_insert As String = "INSERT INTO dbo.[%0] (%1) Values (%3)"

    ''' <summary>
    ''' Added and Modified rows both yield the INSERT text; for example, table T with values 5 and
    ''' 'a' gives INSERT INTO dbo.[T] (...) Values (5,'a'). A row in any other state yields an empty
    ''' string.
    ''' </summary>
    Public Function getRowSQL() As String
        Dim sql As String = ""
        Try
            If dataRow.RowState = DataRowState.Added Then ''添加行
                sql = _sql_insert.Replace("%0", B1Table.TableName).
                    Replace("%1", B1Table.ColumnsString).
                    Replace("%3", getInasertSQLValues)
            End If
            If dataRow.RowState = DataRowState.Deleted Then ''删除行
            End If
            If dataRow.RowState = DataRowState.Modified Then ''修改行
                sql = _sql_insert.Replace("%0", B1Table.TableName).
                    Replace("%1", B1Table.ColumnsString).
                    Replace("%3", getInasertSQLValues)
            End If
            Return sql
        Catch ex As Exception
            Throw
        End Try
        
    End Function

    ''' <summary>
    ''' Joins the column values in Columns order with commas and drops the trailing comma. A table
    ''' with no columns gives an empty string.
    ''' </summary>
    Private Function getInasertSQLValues() As String
        Dim str As String = ""
        For Each col As DataColumn In B1Table.Columns
            str &= getFieldValueSQL(col, dataRow(col)) & ","
        Next
        If str <> "" Then
            str = str.Remove(str.Length - 1, 1)
        End If
        Return str
    End Function

    ''' <summary>
    ''' Strings and unlisted types are quoted with inner quotes doubled, so O'Brien becomes
    ''' 'O''Brien'. Int32 and Decimal become NULL for DBNull, and Decimal is printed with the
    ''' invariant culture, so 1.5 stays 1.5 rather than 1,5. Dates are quoted in their default
    ''' string form.
    ''' </summary>
    Private Function getFieldValueSQL(col As DataColumn, value As Object) As String
        Dim typ As Type = col.DataType
        ''文本类型
        If typ = GetType(String) Then
            Return "'" & Replace(value & "", "'", "''") & "'"
            ''整数类型
        ElseIf typ = GetType(Int32) Then
            Return If(IsDBNull(value), "NULL", CStr(value))
            ''价格类型
        ElseIf typ = GetType(Decimal) Then
            Return If(IsDBNull(value), "NULL", CDec(value).ToString(System.Globalization.CultureInfo.InvariantCulture))
            ''时间类型
        ElseIf typ = GetType(DateTime) Then
            Return "'" & value & "'"
        Else
            Return "'" & Replace(value & "", "'", "''") & "'"
        End If
    End Function

#End Region

    ''' <summary>
    ''' The index and name overloads resolve the column and defer to the column overload, so every
    ''' write gets the same checks.
    ''' </summary>
    Default Public Property Item(columnIndex As Integer) As Object Implements IB1DataRow.Item
        Get
            Dim col As B1DataColumn = B1Table.Columns(columnIndex)
            Return Item(col)
        End Get
        Set(ByVal value As Object)
            Dim col As B1DataColumn = B1Table.Columns(columnIndex)
            Me.Item(col) = value
        End Set
    End Property

    Default Public Property Item(columnName As String) As Object Implements IB1DataRow.Item
        Get
            Dim col As B1DataColumn = B1Table.Columns(columnName)
            Return Item(col)
        End Get
        Set(ByVal value As Object)
            Dim col As B1DataColumn = B1Table.Columns(columnName)
            Me.Item(col) = value
        End Set
    End Property

    Default Public Property Item(column As B1DataColumn) As Object Implements IB1DataRow.Item
        Get
            Return dataRow(column)
        End Get
        Set(value As Object)
            ' Keeps the old value so that a failing logic step with Rollback set can restore it.
            Dim rbv As Object = dataRow(column)
            Try
                If column.CellCheck Is Nothing Then
                ElseIf column.CellCheck.Check(Me, value) = False Then
                    Throw New Exception(column.CellCheck.Error)
                End If
                dataRow(column) = FormatCellValue(value)

                If column.CellLogic Is Nothing Then
                Else
                    ' The value was already written outside this edit, so CancelEdit does not undo
                    ' it. Only the Rollback branch restores the old value.
                    dataRow.BeginEdit()
                    If Not column.CellLogic Is Nothing AndAlso column.CellLogic.DoLogic(Me) = False Then
                        dataRow.CancelEdit()
                        If column.CellLogic.Rollback Then
                            dataRow(column) = rbv
                        End If
                        Throw New Exception(column.CellLogic.Error)
                    End If
                    dataRow.EndEdit()
                End If

                ''赋值操作
                If column.Dependents Is Nothing Then
                Else
                    ' Dependents run only after the value is stored and any logic has passed.
                    column.Dependents.GO(Me)
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Maps Nothing to DBNull.Value, the form DataRow uses for an empty cell.
    ''' </summary>
    Private Function FormatCellValue(value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function


End Class

End Namespace
