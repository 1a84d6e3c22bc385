''' <summary>
''' Pushes a table-structure description into an SAP Business One company through the SAPbobsCOM DI
''' API. For each table, InSBO updates or creates the user table. It then adds each named field that
''' GetFieldID and GetByKey do not find, along with the field's valid values. Success and failure
''' are reported through the return value and through LastErrorCode/LastErrorMessage: 0 and "OK"
''' after a full pass, or -1 and the exception message after the first failure. Each metadata object
''' is released and garbage-collected before the next one is fetched from Company.
''' </summary>
Public Class SBOTableIn
    ''是否有错误码
    Private _ErrCode As Int32
    ''获取发生的错误码，=0，表示发生的正常
    Public ReadOnly Property LastErrorCode() As Int32
        Get
            Return _ErrCode
        End Get
    End Property
    ''错误消息的描述情况，“OK”表示成功
    Private _ErrMsg As String
    ''获取发生的错误消息，="OK",表示是正常的。
    Public ReadOnly Property LastErrorMessage() As String
        Get
            ' Holds Nothing until InSBO has run at least once.
            Return _ErrMsg
        End Get
    End Property
    ''创建用户表结构
    ''Company:    sbo的连接对象
    ''Ts      :    用户的表结构
    Public Function InSBO(ByRef Company As SAPbobsCOM.Company, ByRef Ts As TableStructure.TableStructure)
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim oUserTableMD As SAPbobsCOM.UserTablesMD
        Dim sF As TableStructure.SBOField
        Dim T As TableStructure.SBOTable
        Dim V As TableStructure.SBOValidValue
        Try

            Dim sT As String
            ' Tables are processed in collection order, and the first exception stops all
            ' remaining work. Tables and fields added before that exception stay in the database.
            For Each T In Ts.Tables.TablesCollection

                sT = ""
                ' A table with an empty name is skipped together with all of its fields.
                If T.Name <> "" Then
                    ' sT is the table name that the fields are attached to. System tables keep
                    ' their plain name, user tables get an "@" prefix (for example Name "ORDX"
                    ' becomes "@ORDX"), and any other state is treated like a system table.
                    Select Case T.State
                        Case TableStructure.SBOTableState.bots_System
                            sT = T.Name
                        Case TableStructure.SBOTableState.bots_User
                            sT = "@" & T.Name
                            oUserTableMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                            ' For an existing user table, only the description and type are
                            ' rewritten, because the name is its key.
                            If oUserTableMD.GetByKey(T.Name) Then
                                oUserTableMD.TableDescription = T.Description
                                oUserTableMD.TableType = T.Type
                                If oUserTableMD.Update() <> 0 Then
                                    Throw New Exception(Company.GetLastErrorDescription)
                                End If
                                If System.Runtime.InteropServices.Marshal.IsComObject(oUserTableMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTableMD)
                                oUserTableMD = Nothing
                                GC.Collect()
                            Else
                                ' The lookup object is released first, then a fresh UserTablesMD
                                ' is fetched so that Add starts from an empty object.
                                If System.Runtime.InteropServices.Marshal.IsComObject(oUserTableMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTableMD)
                                oUserTableMD = Nothing
                                GC.Collect()
                                oUserTableMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                                oUserTableMD.TableName = T.Name
                                oUserTableMD.TableDescription = T.Description
                                oUserTableMD.TableType = T.Type
                                If oUserTableMD.Add() <> 0 Then
                                    Throw New Exception(Company.GetLastErrorDescription & " --Table:" & oUserTableMD.TableName)
                                End If
                                If System.Runtime.InteropServices.Marshal.IsComObject(oUserTableMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTableMD)
                                oUserTableMD = Nothing
                                GC.Collect()
                            End If
                        Case Else
                            sT = T.Name
                    End Select

                    For Each sF In T.Fields.FieldsCollection
                        If sF.Name <> "" Then
                            oUserFieldsMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                            ' GetFieldID returns -1 when CUFD has no matching row. A field that
                            ' GetByKey finds is left untouched and never updated, so changed
                            ' definitions for existing fields are not applied.
                            If oUserFieldsMD.GetByKey(sT, GetFieldID(sT, sF.Name, Company)) Then
                                If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
                                oUserFieldsMD = Nothing
                                GC.Collect()
                                Continue For
                            End If

                            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
                            oUserFieldsMD = Nothing
                            GC.Collect()
                            oUserFieldsMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                            oUserFieldsMD.TableName = sT
                            oUserFieldsMD.Name = sF.Name
                            oUserFieldsMD.Description = sF.Description
                            oUserFieldsMD.Type = sF.DataType
                            oUserFieldsMD.SubType = sF.SubType
                            oUserFieldsMD.EditSize = sF.EditSize
                            oUserFieldsMD.DefaultValue = sF.DefaultValue
                            oUserFieldsMD.LinkedTable = sF.LinkTable
                            ' Each value and description pair is written to the ValidValues
                            ' collection and then committed with ValidValues.Add before the next
                            ' pair is written.
                            If sF.ValidValues.Count > 0 Then
                                For Each V In sF.ValidValues.ValidvaluesCollection
                                    oUserFieldsMD.ValidValues.Value = V.Value
                                    oUserFieldsMD.ValidValues.Description = V.Description
                                    oUserFieldsMD.ValidValues.Add()
                                Next
                            End If
                            ' A nonzero result becomes an exception carrying the DI error text
                            ' plus the table and field names, which the Catch block turns into the
                            ' error state.
                            If oUserFieldsMD.Add() <> 0 Then
                                Throw New Exception(Company.GetLastErrorDescription & "--Talbe:" & oUserFieldsMD.TableName & " --Field:" & oUserFieldsMD.Name)

                            End If
                            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
                            oUserFieldsMD = Nothing
                            GC.Collect()
                        End If
                    Next
                End If
            Next
            ' Reached only after every table and field has been handled without an exception.
            _ErrCode = 0
            _ErrMsg = "OK"
            Return _ErrCode
        Catch Ex As Exception
            ' Every failure, whether from the DI API or from the code itself, is reported as the
            ' same code -1.
            _ErrCode = -1
            _ErrMsg = Ex.Message
            Return _ErrCode
        Finally
            ' Runs on both the success and the failure path, dropping references and waiting for
            ' finalizers so leftover COM wrappers are cleaned up before returning.
            T = Nothing
            sF = Nothing
            V = Nothing
            oUserTableMD = Nothing
            oUserFieldsMD = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function
    Private Function GetFieldID(ByVal tableName As String, ByVal fieldName As String, ByRef Company As SAPbobsCOM.Company) As Long
        Dim rs As SAPbobsCOM.Recordset = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Looks up the field in CUFD by table name and alias. Single quotes in either value are
        ' doubled so the literal stays intact.
        Dim s As String = "Select isnull(fieldid,-1),TableId,aliasid from cufd where TableId = N'" + Replace(tableName, "'", "''") + "' and aliasid = N'" & Replace(fieldName, "'", "''") & "'"
        rs.DoQuery(s)
        Console.Write(rs.RecordCount)
        GetFieldID = -1
        ' Returns the first column of the first row. If there are zero rows, the initial -1 stays,
        ' so an unknown field such as "U_X" on "@ORDX" yields -1.
        If Not (rs.RecordCount = 0) Then
            GetFieldID = rs.Fields.Item(0).Value
        Else
            GetFieldID = -1 '没有找到，则为-1
        End If
        rs = Nothing
    End Function

End Class
