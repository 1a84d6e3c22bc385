' Keeps a master column's list of dependents, each pairing a B1DataTable with one of its columns.
' GO reads the master column's value from a given row. For each dependent, it selects the rows of
' that table whose dependent column equals the value and writes the value into them. Dependents
' are added as objects or as table/column pairs, and removed by index, by object, or by matching
' table and column.
Imports System.Collections.Generic
Imports System.Linq

Namespace B1Data

    ''' <summary>
    ''' Columns that follow a master column. GO pushes the master value into every matching row of
    ''' each dependent table.
    ''' </summary>
    Public Class Dependents
        Implements IDependents

        Public Sub New(ByVal Column As B1DataColumn)
            _Column = Column
        End Sub

        Public Sub Add(ByVal table As B1DataTable, ByVal column As B1DataColumn)
            Dim d As New Dependent(column.Table, column)
            Add(d)
        End Sub

        Public Sub Remove(ByVal i As Integer)
            _List.RemoveAt(i)
        End Sub

        Public Sub Remove(ByVal Dependent As Dependent)
            _List.Remove(Dependent)
        End Sub

        Public Sub Remove(ByVal table As B1DataTable, ByVal column As B1DataColumn)

            ' Walks the list from the end so RemoveAt does not shift entries that are still to be
            ' checked. Every matching pair is removed, not just the first one.
            For i As Integer = _List.Count - 1 To 0 Step -1
                Dim d As Dependent = _List(i)
                If d.Table.Equals(table) AndAlso d.Column.Equals(column) Then
                    _List.RemoveAt(i)
                End If
            Next

        End Sub

        Public Sub GO(ByVal MasterRow As B1DataRow) Implements IDependents.GO
            Dim value As Object = MasterRow(_Column)

            For Each dpt As Dependent In _List
                ' The filter is the column name, " = ", and the value as text with no quoting. For
                ' a dependent column named DocEntry and a master value of 12, the filter is
                ' "DocEntry = 12".
                Dim rows As B1DataRow() = dpt.Table.Select(dpt.Column.ColumnName + " = " & value)

                For Each dptRow As B1DataRow In rows
                    dptRow(dpt.Column) = value
                Next
            Next
        End Sub

#Region "私有成员"

        Private _List As New List(Of Dependent)
        Private _Column As B1DataColumn

        Public Sub Add(Dependent As Dependent) Implements IDependents.Add
            _List.Add(Dependent)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' 依赖关系，当前列依赖的列
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Dependent
        Implements IDependent

        Public ReadOnly Property Table As B1DataTable
            Get
                Return _Table
            End Get
        End Property

        Public ReadOnly Property Column As B1DataColumn
            Get
                Return _Column
            End Get
        End Property

#Region "构造函数"

        Public Sub New(ByVal Table As B1DataTable, ByVal Column As B1DataColumn)
            _Table = Table
            _Column = Column
        End Sub

#End Region

        Private _Table As B1DataTable
        Private _Column As B1DataColumn


    End Class
End Namespace
