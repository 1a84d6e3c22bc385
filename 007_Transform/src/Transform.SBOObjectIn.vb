''' <summary>
''' Registers each object in an ObjectStructure with the company through the DI API user-object
''' metadata object. An object whose code GetByKey already finds is left unchanged. Otherwise a
''' fresh metadata object is filled with its settings, child tables, find columns and form columns,
''' and a non-zero Add result becomes an exception carrying the company's last error description.
''' The COM object is released after each object. The first exception stops the loop and records -1
''' and its message, while objects added earlier stay registered.
''' </summary>
Public Class SBOObjectIn

#Region "Private Variables"
    Dim _ErrCode As Integer
    Dim _ErrMsg As String

#End Region

#Region "Properties"

#Region "LastErrorCode"
    Public ReadOnly Property LastErrorCode() As Integer
        Get
            Return _ErrCode
        End Get
    End Property
#End Region

#Region "LastErrorMessage"
    Public ReadOnly Property LastErrorMessage() As String
        Get
            Return _ErrMsg
        End Get
    End Property
#End Region
#End Region

    Public Function InSBO(ByRef [Company] As SAPbobsCOM.Company, ByRef OS As Transform.ObjectStructure.ObjectStructure) As Integer
        Dim UserObjectsMD As SAPbobsCOM.UserObjectsMD = Nothing
        Dim UserDefineObject As Transform.ObjectStructure.UserDefineObject
        Dim ChildTable As Transform.ObjectStructure.ChildTable
        Dim FindColumn As Transform.ObjectStructure.FindColumn
        Dim FormColumn As Transform.ObjectStructure.FormColumn
        Try
            For Each UserDefineObject In OS.UserDefineObjects.UserDefineObjectsCollection
                UserObjectsMD = [Company].GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                If UserObjectsMD.GetByKey(UserDefineObject.Code) = True Then
                    'No Issue
                Else
                    If System.Runtime.InteropServices.Marshal.IsComObject(UserObjectsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserObjectsMD)
                    UserObjectsMD = Nothing
                    System.GC.Collect()
                    UserObjectsMD = [Company].GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                    With UserObjectsMD
                        .Code = UserDefineObject.Code
                        .TableName = UserDefineObject.TableName
                        .Name = UserDefineObject.Name
                        .ManageSeries = UserDefineObject.ManageSeries
                        .CanYearTransfer = UserDefineObject.CanYearTransfer
                        .CanLog = UserDefineObject.CanLog
                        .CanFind = UserDefineObject.CanFind
                        .CanDelete = UserDefineObject.CanDelete
                        .CanCreateDefaultForm = UserDefineObject.CanCreateDefaultForm
                        .CanClose = UserDefineObject.CanClose
                        .CanCancel = UserDefineObject.CanCancel
                        .ObjectType = UserDefineObject.ObjectType
                        .LogTableName = UserDefineObject.LogTableName
                        For Each ChildTable In UserDefineObject.ChildTables.ChildTableCollection
                            .ChildTables.TableName = ChildTable.TableName
                            .ChildTables.LogTableName = ChildTable.LogTableName
                            .ChildTables.Add()
                        Next
                        For Each FindColumn In UserDefineObject.FindColumns.FindColumnCollection
                            .FindColumns.ColumnAlias = FindColumn.ColumnAlias
                            .FindColumns.ColumnDescription = FindColumn.ColumnDescription
                            .FindColumns.Add()
                        Next
                        For Each FormColumn In UserDefineObject.FormColumns.FormColumnCollection
                            .FormColumns.FormColumnAlias = FormColumn.ColumnAlias
                            .FormColumns.FormColumnDescription = FormColumn.ColumnDescription
                            .FormColumns.Add()
                        Next
                        If .Add <> 0 Then Throw New System.Exception([Company].GetLastErrorDescription)
                    End With
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(UserObjectsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UserObjectsMD)
                UserObjectsMD = Nothing
                System.GC.Collect()
            Next
            _ErrCode = 0
            _ErrMsg = "OK"
            Return _ErrCode
        Catch ex As Exception
            _ErrCode = -1
            _ErrMsg = ex.Message
            If UserObjectsMD IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(UserObjectsMD) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UserObjectsMD)
                UserObjectsMD = Nothing
            End If
            Return _ErrCode
        End Try
    End Function

End Class
