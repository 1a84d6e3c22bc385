// Stand-in for the ERP's data API (DI API): the enumerations the project's code names.
// Member names are the ones the code uses; values are the stand-in's own.
namespace SAPbobsCOM
{
    public enum BoObjectTypes
    {
        oBusinessPartners = 2,
        oInvoices = 13,
        oDeliveryNotes = 15,
        oOrders = 17,
        oPurchaseInvoices = 18,
        oPurchaseOrders = 22,
        oMessages = 81,
        oDrafts = 112,
        oUserTables = 153,
        oUserFields = 152,
        oUserObjectsMD = 206,
        BoRecordset = 300,
    }

    public enum BoSuppLangs { ln_English = 3, ln_Chinese = 15 }

    public enum BoDataServerTypes { dst_MSSQL2005 = 4, dst_MSSQL2008 = 6 }

    public enum BoUDOObjType { boud_MasterData = 1, boud_Document = 3 }

    public enum BoUTBTableType
    {
        bott_NoObject = 0,
        bott_MasterData = 1,
        bott_MasterDataLines = 2,
        bott_Document = 3,
        bott_DocumentLines = 4,
    }

    public enum BoFieldTypes { db_Alpha = 0, db_Memo = 1, db_Numeric = 2, db_Date = 3, db_Float = 4 }

    public enum BoFldSubTypes
    {
        st_None = 0,
        st_Address = 1,
        st_Phone = 2,
        st_Time = 3,
        st_Rate = 4,
        st_Sum = 5,
        st_Price = 6,
        st_Quantity = 7,
        st_Percentage = 8,
        st_Measurement = 9,
        st_Link = 10,
        st_Image = 11,
    }

    public enum MessagesServiceDataInterfaces { msdiMessage = 0 }

    public enum ServiceTypes { MessagesService = 0 }

    public enum RecordsetXMLModeEnum { rxmData = 0, rxmDataAndSchema = 1 }
}
