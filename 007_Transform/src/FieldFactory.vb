' Turns a DI API user field into a FieldProperty whose template and C# type are ready for
' ToString. It first classifies the database type into a FieldTypeEnum, then maps that value to a
' C# type name and a default expression.
Imports SAPbobsCOM

Public Class FieldFactory

#Region "Field Factory"
  Public Sub New()
  End Sub

  Public Function getFieldProperty(ByVal [field] As Field) As FieldProperty
    Dim fp As New FieldProperty([field])
    fp._fieldType = CreateFiledType(getFieldType(fp.B1Field))
    fp._PropertyString = My.Resources.B1Object_FieldProperty

    Return fp
  End Function

  ''' <summary>
  ''' Each handled case sets both the type name and the default expression that the property
  ''' template uses.
  ''' </summary>
  Private Function CreateFiledType(ByVal FieldType As FieldTypeEnum) As FieldType
    Dim fieldtype1 As New FieldType(FieldType)
    Select Case FieldType
      Case FieldTypeEnum.ft_Date
        fieldtype1._Default = "System.DateTime.MinValue"
        fieldtype1._Type = "DateTime"
        Exit Select
      Case FieldTypeEnum.ft_Decimal
        fieldtype1._Default = "0"
        fieldtype1._Type = "decimal"
        Exit Select
      Case FieldTypeEnum.ft_Integer
        fieldtype1._Default = "0"
        fieldtype1._Type = "int"
        Exit Select
      Case FieldTypeEnum.ft_String
        fieldtype1._Default = "string.Empty"
        fieldtype1._Type = "string"
        Exit Select

    End Select

    Return fieldtype1
  End Function

  ''' <summary>
  ''' Alpha and memo fields become strings, numeric fields become integers and float fields become
  ''' decimals. A date field whose subtype is st_Time becomes an integer, so a time-of-day field
  ''' yields an int property with default 0.
  ''' </summary>
  Private Function getFieldType(ByVal [field] As Field) As FieldTypeEnum
    Select Case [field].Type
              Case BoFieldTypes.db_Alpha
        Return FieldTypeEnum.ft_String
              Case BoFieldTypes.db_Date
                  If [field].SubType = SAPbobsCOM.BoFldSubTypes.st_Time Then
                      Return FieldTypeEnum.ft_Integer
                  Else
                      Return FieldTypeEnum.ft_Date
                  End If
              Case BoFieldTypes.db_Float
                  Return FieldTypeEnum.ft_Decimal
              Case BoFieldTypes.db_Memo
                  Return FieldTypeEnum.ft_String
              Case BoFieldTypes.db_Numeric
                  Return FieldTypeEnum.ft_Integer
          End Select
  End Function

#End Region
End Class
