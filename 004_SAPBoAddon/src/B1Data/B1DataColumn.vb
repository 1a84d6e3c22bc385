' Extends the ADO.NET column with per-column validation, business logic, code rule, dependents and
' valid values, which B1DataRow's column setter consults when a cell is written.
Imports SAPBoAddon.B1Data
Imports SAPBoAddon.B1Data.B1WinForms
Imports SAPbobsCOM

Namespace B1Data
Public Class B1DataColumn
    Inherits System.Data.DataColumn
    Implements B1Data.IB1DataColumn
    Private _CheckValue As CellCheckValue
    Private _ValidValues As B1ValidValues
    Private _CellLogic As CellBusinessLogic
    Private _CodeRule As CodeRule
    Private _Dependents As Dependents


    Public Sub New()
        MyBase.New()
        ' Only the valid-values list is created up front, bound to this column. The other settings
        ' stay Nothing until assigned, and the row setter skips any that are Nothing.
        _ValidValues = New B1ValidValues(Me)
    End Sub

    Public Property CellCheck As CellCheckValue
        Get
            Return _CheckValue
        End Get
        Set(value As CellCheckValue)
            _CheckValue = value
        End Set
    End Property

    Public Property Dependents As Dependents
        Get
            Return _Dependents
        End Get
        Set(value As Dependents)
            _Dependents = value
        End Set
    End Property

    Public Property CellLogic As CellBusinessLogic
        Get
            Return _CellLogic
        End Get
        Set(Value As CellBusinessLogic)
            _CellLogic = Value
        End Set
    End Property

    Public Property CodeRule As CodeRule
        Get
            Return _CodeRule
        End Get
        Set(Value As CodeRule)
            _CodeRule = Value
        End Set
    End Property

    ''' <summary>
    ''' Hides the base property to return the owning table as B1DataTable, so the column must belong
    ''' to one.
    ''' </summary>
    Public Shadows ReadOnly Property Table As B1DataTable
        Get
            Return MyBase.Table
        End Get
    End Property

    Public ReadOnly Property ValidValues As B1ValidValues
        Get
            Return _ValidValues
        End Get
    End Property

End Class


End Namespace
