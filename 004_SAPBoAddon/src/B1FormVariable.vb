''' <summary>
''' Pairs a name, fixed by the constructor and read-only afterwards, with a value of any type that
''' can be read or replaced at any time.
''' </summary>
Public Class B1FormVariable

    Sub New(Name As String)
        _Name = Name
    End Sub

    Private _Name As String
    ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Private _Obj As Object
    Property Value() As Object
        Get
            Return _Obj
        End Get
        Set(value As Object)
            _Obj = value
        End Set
    End Property


End Class
