' Pairs one user field with its mapped C# type and a text template, and renders the template by
' substituting field and type values for bracketed placeholders.
Imports SAPbobsCOM

Public Class FieldProperty

#Region "Private Fields"
  Private _B1field As Field
  Friend _fieldType As FieldType
  Friend _PropertyString As String
#End Region
  Private _vType As String
  Private _vTypeDefault As String
  Private _vFieldName As String
  Private _vFieldNameEx As String
  Private _vFieldDescription As String

  Friend Sub New(ByVal B1Field As Field)
    _vType = "[$Type]"
    _vTypeDefault = "[$Type.Default]"
    _vFieldName = "[$Field.Name]"
    _vFieldNameEx = "[$Field.NameEx]"
    _vFieldDescription = "[$Field.Description]"
    _B1field = B1Field
  End Sub

#Region "Public Properties"
  Public ReadOnly Property PropertyString() As String
    Get
      Return _PropertyString
    End Get
  End Property

  Public ReadOnly Property B1Field() As Field
    Get
      Return _B1field
    End Get
  End Property

  Public ReadOnly Property FieldType() As FieldType
    Get
      Return _fieldType
    End Get
  End Property

  Public Overrides Function ToString() As String
    ' Needs FieldType and the template to be set first, as getFieldProperty does. No placeholder
    ' contains another, so the replacement order doesn't matter. NameEx drops the first two
    ' characters of the name, so U_Qty gives Qty.
    Return _PropertyString.Replace(_vType, FieldType.Type).Replace(_vTypeDefault, FieldType.Default).Replace(_vFieldName, _B1field.Name).Replace(_vFieldDescription, _B1field.Description).Replace(_vFieldNameEx, B1Field.Name.Substring(2))
  End Function
#End Region


End Class
