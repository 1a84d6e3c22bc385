''' <summary>
''' The C# type a user field becomes in generated code.
''' </summary>
Public Enum FieldTypeEnum
    ft_String
    ft_Integer
    ft_Decimal
    ft_Date
End Enum

''' <summary>
''' Yes/No flags of a user-defined object, read from and written to XML by name; the values match
''' the DI API's BoYesNoEnum, to which they are assigned.
''' </summary>
Public Enum SBOYesNo
    No = SAPbobsCOM.BoYesNoEnum.tNO
    Yes = SAPbobsCOM.BoYesNoEnum.tYES
End Enum

''' <summary>
''' The kind of a user-defined object; the values match the DI API's BoUDOObjType.
''' </summary>
Public Enum SBOObjectType
    boud_MasterData = SAPbobsCOM.BoUDOObjType.boud_MasterData
    boud_Document = SAPbobsCOM.BoUDOObjType.boud_Document
End Enum

''' <summary>
''' Logon language; the values match the DI API's BoSuppLangs.
''' </summary>
Public Enum SBOSupLanguage
    ln_English = SAPbobsCOM.BoSuppLangs.ln_English
    ln_Chinese = SAPbobsCOM.BoSuppLangs.ln_Chinese
End Enum

''' <summary>
''' The database server type of a DI logon; the values match the DI API's BoDataServerTypes.
''' </summary>
Public Enum SBODateServerType
    dst_MSSQL2005 = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2005
    dst_MSSQL2008 = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2008
End Enum

Namespace TableStructure
    ''' <summary>
    ''' The type of a user table, read from and written to XML by name; the values match the DI
    ''' API's BoUTBTableType.
    ''' </summary>
    Public Enum SBOTableType
        bott_NoObject = SAPbobsCOM.BoUTBTableType.bott_NoObject
        bott_MasterData = SAPbobsCOM.BoUTBTableType.bott_MasterData
        bott_MasterDataLines = SAPbobsCOM.BoUTBTableType.bott_MasterDataLines
        bott_Document = SAPbobsCOM.BoUTBTableType.bott_Document
        bott_DocumentLines = SAPbobsCOM.BoUTBTableType.bott_DocumentLines
    End Enum

    ''' <summary>
    ''' Whether a table is the ERP's own (fields are added to it by name) or a user table ("@" name).
    ''' </summary>
    Public Enum SBOTableState
        bots_System
        bots_User
    End Enum

    ''' <summary>
    ''' The data type of a user field; the values match the DI API's BoFieldTypes.
    ''' </summary>
    Public Enum SBOFieldDataType
        db_Alpha = SAPbobsCOM.BoFieldTypes.db_Alpha
        db_Memo = SAPbobsCOM.BoFieldTypes.db_Memo
        db_Numeric = SAPbobsCOM.BoFieldTypes.db_Numeric
        db_Date = SAPbobsCOM.BoFieldTypes.db_Date
        db_Float = SAPbobsCOM.BoFieldTypes.db_Float
    End Enum

    ''' <summary>
    ''' The subtype of a user field; the values match the DI API's BoFldSubTypes.
    ''' </summary>
    Public Enum SBOFieldSubType
        st_None = SAPbobsCOM.BoFldSubTypes.st_None
        st_Address = SAPbobsCOM.BoFldSubTypes.st_Address
        st_Phone = SAPbobsCOM.BoFldSubTypes.st_Phone
        st_Time = SAPbobsCOM.BoFldSubTypes.st_Time
        st_Rate = SAPbobsCOM.BoFldSubTypes.st_Rate
        st_Sum = SAPbobsCOM.BoFldSubTypes.st_Sum
        st_Price = SAPbobsCOM.BoFldSubTypes.st_Price
        st_Quantity = SAPbobsCOM.BoFldSubTypes.st_Quantity
        st_Percentage = SAPbobsCOM.BoFldSubTypes.st_Percentage
        st_Measurement = SAPbobsCOM.BoFldSubTypes.st_Measurement
        st_Link = SAPbobsCOM.BoFldSubTypes.st_Link
        st_Image = SAPbobsCOM.BoFldSubTypes.st_Image
    End Enum
End Namespace
