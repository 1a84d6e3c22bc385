''' <summary>
''' Holds one field category's C# type name and default-value expression. FieldFactory writes them
''' through the Friend fields, and the property template reads them through the read-only
''' properties.
''' </summary>
Public Class FieldType

  Friend _TypeEnum As FieldTypeEnum
  Friend _Type As String
  Friend _Default As String

  Public ReadOnly Property Type() As String
    Get
      Return _Type
    End Get
  End Property

  Public ReadOnly Property [Default]() As String
    Get
      Return _Default
    End Get
  End Property

  Public ReadOnly Property TypeEnum() As FieldTypeEnum
    Get
      Return Me._TypeEnum
    End Get
  End Property

  Public Sub New(ByVal TypeEnum As FieldTypeEnum)
    _TypeEnum = TypeEnum
  End Sub

End Class
