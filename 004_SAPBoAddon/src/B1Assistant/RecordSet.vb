' Moves data from DI API recordsets into UI data sources and ADO.NET DataTables, converting each
' value to the form its target column expects. SetValuesTodbds maps columns by name and calls
' FormatValuesTodbds for each value. ReturnDataTable and ReturnDataTableEx both type their columns
' through GetFieldDotNetTypeSign. ReturnDataTable reads values field by field. ReturnDataTableEx
' parses the recordset's XML instead. The shared application and company objects are copied once
' from B1Connections when the class is first used.
Imports System
Imports System.Data
Imports System.Xml

Namespace B1Assistant
''' <summary>
''' 记录集Assistant模块
''' </summary>
''' <remarks></remarks>
Public Class RecordSet

  
    ''' <summary>
    ''' SBO application object
    ''' </summary>
    ''' <remarks>SBO application object</remarks>
    Public Shared SBOApp As SAPbouiCOM.Application
    ''' <summary>
    ''' SBO company object
    ''' </summary>
    ''' <remarks>sbo company object</remarks>
    Public Shared SBOCompany As SAPbobsCOM.Company

    ''' <summary>
    ''' Runs once, before the first use of any shared member. If either connection object is
    ''' missing, the exception surfaces as a TypeInitializationException, and the class stays
    ''' unusable for the rest of the process.
    ''' </summary>
    Shared Sub New()

        If B1Connections.CreateInstance.SBOApp Is Nothing Then Throw New Exception("Sbo Application Object is not initialized.")
        If B1Connections.CreateInstance.SBOCompany Is Nothing Then Throw New Exception("Sbo Company Object is not initialized.")

        SBOApp = B1Connections.CreateInstance.SBOApp
        SBOCompany = B1Connections.CreateInstance.SBOCompany


    End Sub

    ''' <summary>
    ''' 将recordset中的每一个记录插入dbdatasource中
    ''' </summary>
    ''' <param name="oRs">SBO recordset 对象</param>
    ''' <param name="dbds">只能操作DBDataSource中的一个DBDataSource对象，不用清空它内部已有的记录，否则抛出异常</param>
    ''' <remarks></remarks>
    Public Shared Sub SetValuesTodbds(ByVal oRs As SAPbobsCOM.Recordset, ByVal dbds As SAPbouiCOM.DBDataSource)
        Try
            ' Caches the data source's field names by position, so each recordset column can be
            ' matched against them by index.
            Dim dbdsFields(dbds.Fields.Count - 1) As String
            Dim i, j As Integer
            For i = 0 To (dbds.Fields.Count - 1)
                dbdsFields(i) = dbds.Fields.Item(i).Name
            Next

            ' rsFields(i) holds the data source field index for recordset column i, or -1 when no
            ' field has that name. A column with no match is ignored when rows are copied. If
            ' several fields share a name, the last match wins.
            Dim rsFields(oRs.Fields.Count - 1) As Integer
            Dim KeyName As String

            For i = 0 To rsFields.Length - 1
                rsFields(i) = -1
                KeyName = oRs.Fields.Item(i).Name
                For j = 0 To dbdsFields.Length - 1
                    If KeyName = dbdsFields(j) Then rsFields(i) = j
                Next
            Next

            ' Copies from the recordset's current position up to EoF, with no MoveFirst. The
            ' caller must position the recordset first, and it is left at EoF afterwards.
            While Not oRs.EoF
                ' Appends a blank row after the existing rows and points Offset at it, so SetValue
                ' writes into that new row and existing data is kept.
                dbds.InsertRecord(dbds.Size)
                dbds.Offset = dbds.Size - 1
                For i = 0 To rsFields.Length - 1
                    If Not rsFields(i) = -1 Then
                        dbds.SetValue(rsFields(i), dbds.Offset, FormatValuesTodbds(dbds.Fields.Item(rsFields(i)), oRs.Fields.Item(i).Value))
                    End If
                Next
                oRs.MoveNext()
            End While
        Catch ex As Exception
            ' Any failure is rethrown with the original message appended. Rows inserted before the
            ' failure stay in the data source.
            Throw New Exception("faild set recordset values to dbdatasource." + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' 将R记录集转换为D记录集格式
    ''' </summary>
    ''' <param name="dbdsField">DBDataSource Field对象</param>
    ''' <param name="Values">recordset.fields.item(x).value</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatValuesTodbds(ByVal dbdsField As SAPbouiCOM.Field, ByVal Values As Object) As Object

        Try
            ' Chooses the conversion from the target field's UI type, not from the value's own
            ' type.
            Select Case dbdsField.Type
                Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                    Return Values.ToString.TrimEnd
                Case SAPbouiCOM.BoFieldsType.ft_Date
                    ' A date field of size 8 takes yyyyMMdd text, and blank input stays "". Any
                    ' other size gets the raw value, with blank input turned into 0.
                    If dbdsField.Size <> 8 Then
                        If Values.ToString.TrimEnd = "" Then
                            Return 0
                        Else
                            Return Values
                        End If
                    Else
                        If Values.ToString.TrimEnd = "" Then
                            Return ""
                        Else
                            ' Format relies on Values being a date. A non-date value gives other
                            ' text or throws, and the error is wrapped below.
                            Return Format(Values, "yyyyMMdd")
                        End If
                    End If

                Case SAPbouiCOM.BoFieldsType.ft_Float

                    ' Blank input gives 0. Otherwise the value goes through Decimal, so the string
                    ' has no exponent form and uses the invariant culture's decimal separator.
                    If Values.ToString.TrimEnd = "" Then
                        Return 0
                    Else

                        ' For example, 12.5 becomes "12.5" even where the current culture would
                        ' write "12,5".
                        Return CDec(Values).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    End If
                Case SAPbouiCOM.BoFieldsType.ft_NotDefined
                    Return Values.ToString.TrimEnd

                Case SAPbouiCOM.BoFieldsType.ft_Integer

                    If Values.ToString.TrimEnd = "" Then
                        Return 0
                    Else
                        ' Non-integer numbers and numeric strings go through VB conversion rules.
                        ' Text that cannot be read as a number throws.
                        Return CType(Values, Integer)
                    End If

                Case SAPbouiCOM.BoFieldsType.ft_Text
                    ' Unlike the alphanumeric case, text fields keep their trailing spaces.
                    Return Values.ToString

                Case Else
                    Return Values.ToString

            End Select
        Catch ex As Exception
            Throw New Exception("format dbds value to sql faild." + ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' 将SBO 的yn型字符串转换成boolean型数值.
    ''' </summary>
    ''' <param name="Value">value值 Y 或者 N</param>
    ''' <returns>布尔值</returns>
    ''' <remarks></remarks>
    Public Shared Function TransYNtoBoolean(ByVal Value As String) As Boolean
        ' Only an exact uppercase "Y" gives True. "y", "", Nothing and any other text give False.
        If Value = "Y" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 将记录集转换为DataTable
    ''' </summary>
    ''' <param name="oRs">SBOCOM的记录集</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function ReturnDataTable(ByVal oRs As SAPbobsCOM.Recordset) As DataTable

        Try
            Dim dt As DataTable
            Dim col As DataColumn
            Dim row As DataRow
            Dim R As Integer
            Dim C As SAPbobsCOM.Field

            dt = New DataTable
            ' Builds one DataTable column for each recordset field, in the same order and with the
            ' same name, and takes the .NET type from GetFieldDotNetTypeSign.
            For R = 0 To oRs.Fields.Count - 1
                C = oRs.Fields.Item(R)
                col = New DataColumn
                col.ColumnName = C.Name
                col.DataType = Type.GetType(GetFieldDotNetTypeSign(C))
                dt.Columns.Add(col)
            Next


            ' Reads from the current position to EoF, so rows already passed are not included. The
            ' value assigned to a typed column must convert to that column's type, or the error is
            ' wrapped below.
            While Not oRs.EoF

                row = dt.NewRow
                For R = 0 To oRs.Fields.Count - 1
                    If row.Item(R).GetType() Is Type.GetType("System.DateTime") Then
                        row.Item(R) = oRs.Fields.Item(R).Value
                    Else
                        row.Item(R) = oRs.Fields.Item(R).Value
                    End If
                Next

                dt.Rows.Add(row)

                oRs.MoveNext()

            End While

            Return dt


        Catch ex As Exception

            Throw New Exception("create system.data.table faild." + ex.Message)

        End Try


    End Function

    ''' <summary>
    ''' 更新的getdatatable方法，可以处理很多字段类型的映射关系
    ''' </summary>
    ''' <param name="oRs">Recordset对象</param>
    ''' <returns>DataTable对象</returns>
    ''' <remarks>waiting</remarks>
    Public Shared Function ReturnDataTableEx(ByVal oRs As SAPbobsCOM.Recordset) As DataTable
        Try
            Dim dt As DataTable
            Dim col As DataColumn
            Dim row As DataRow
            Dim itemRow As XmlElement
            Dim C, R, colNo As Integer
            Dim myXmlDoc As XmlDocument
            Dim nodeList As XmlNodeList
            Dim field As SAPbobsCOM.Field

            ' The columns are built the same way as in ReturnDataTable. The values come from
            ' parsing GetAsXML rather than from the Field objects.
            dt = New DataTable
            For C = 0 To oRs.Fields.Count - 1
                field = oRs.Fields.Item(C)
                col = New DataColumn
                col.ColumnName = field.Name
                col.DataType = Type.GetType(GetFieldDotNetTypeSign(field))
                dt.Columns.Add(col)
            Next
            ' When the recordset is empty, the table is returned with its columns and no rows.
            If oRs.RecordCount > 0 Then
                myXmlDoc = New XmlDocument
                myXmlDoc.LoadXml(oRs.GetAsXML)
                ' Each "row" element of the XML holds one record, and its child nodes are taken by
                ' position. This relies on their order matching the column order built above.
                nodeList = myXmlDoc.GetElementsByTagName("row")
                For R = 0 To nodeList.Count - 1
                    row = dt.NewRow
                    itemRow = CType(nodeList.Item(R), XmlElement)
                    For colNo = 0 To itemRow.ChildNodes.Count - 1
                        ' Empty text becomes DBNull in every non-string column, because the Int32,
                        ' Decimal and DateTime conversions below cannot take "". String columns
                        ' keep "".
                        If itemRow.ChildNodes(colNo).InnerText = "" AndAlso dt.Columns(colNo).DataType IsNot GetType(String) Then
                            row.Item(colNo) = DBNull.Value
                        ElseIf dt.Columns(colNo).DataType.FullName = "System.DateTime" Then
                            ' Date columns expect 8-digit yyyyMMdd text. Any other non-empty
                            ' format throws, and the error is rewrapped below.
                            row.Item(colNo) = DateTime.ParseExact(itemRow.ChildNodes(colNo).InnerText, "yyyyMMdd", Nothing)
                        ElseIf dt.Columns(colNo).DataType Is GetType(System.Decimal) Then
                            ' Float style with the invariant culture accepts a decimal point, a
                            ' sign and an exponent, so "1.5E2" gives 150.
                            row.Item(colNo) = System.Decimal.Parse(itemRow.ChildNodes(colNo).InnerText, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
                        Else
                            ' Text assigned to an Int32 column is converted by the DataRow.
                            ' Non-numeric text throws there.
                            row.Item(colNo) = itemRow.ChildNodes(colNo).InnerText
                        End If
                    Next colNo
                    dt.Rows.Add(row)
                Next R
            End If
            Return dt
        Catch ex As Exception
            Throw New Exception("Create system.data.table faild!" + ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the .NET type name that a DataTable column should use for a DI API field. The choice
    ''' is made on the field type first and then on its subtype.
    ''' </summary>
    Public Shared Function GetFieldDotNetTypeSign(ByVal rsField As SAPbobsCOM.Field) As String
        Try
            Select Case rsField.Type
                Case SAPbobsCOM.BoFieldTypes.db_Alpha
                    Select Case rsField.SubType
                        Case SAPbobsCOM.BoFldSubTypes.st_None
                            Return "System.String"
                        Case SAPbobsCOM.BoFldSubTypes.st_Address
                            Return "System.String"
                        Case SAPbobsCOM.BoFldSubTypes.st_Phone
                            Return "System.String"
                        Case SAPbobsCOM.BoFldSubTypes.st_Image
                            Return "System.String"
                        Case Else
                            Return "System.String"
                    End Select
                ' A plain date maps to DateTime. A time subtype maps to Int32, because the value
                ' is an hhmm number such as 930. Other date subtypes stay text.
                Case SAPbobsCOM.BoFieldTypes.db_Date
                    Select Case rsField.SubType
                        Case SAPbobsCOM.BoFldSubTypes.st_None
                            Return "System.DateTime"
                        Case SAPbobsCOM.BoFldSubTypes.st_Time
                            Return "System.Int32"
                        Case Else
                            Return "System.String"
                    End Select
                Case SAPbobsCOM.BoFieldTypes.db_Memo
                    Select Case rsField.SubType
                        Case SAPbobsCOM.BoFldSubTypes.st_None
                            Return "System.String"
                        Case SAPbobsCOM.BoFldSubTypes.st_Link
                            Return "System.String"
                        Case Else
                            Return "System.String"
                    End Select
                ' Every float subtype maps to Decimal, which matches the Decimal parsing in
                ' ReturnDataTableEx.
                Case SAPbobsCOM.BoFieldTypes.db_Float
                    Select Case rsField.SubType
                        Case SAPbobsCOM.BoFldSubTypes.st_Measurement

                            Return "System.Decimal"

                        Case SAPbobsCOM.BoFldSubTypes.st_Percentage

                            Return "System.Decimal"

                        Case SAPbobsCOM.BoFldSubTypes.st_Price

                            Return "System.Decimal"

                        Case SAPbobsCOM.BoFldSubTypes.st_Quantity

                            Return "System.Decimal"

                        Case SAPbobsCOM.BoFldSubTypes.st_Rate

                            Return "System.Decimal"

                        Case Else

                            Return "System.Decimal"

                    End Select
                Case SAPbobsCOM.BoFieldTypes.db_Numeric
                    Select Case rsField.SubType
                        Case SAPbobsCOM.BoFldSubTypes.st_None
                            Return "System.Int32"
                        Case Else
                            Return "System.Int32"
                    End Select
                Case Else
                    Return "System.String"
            End Select
        Catch ex As Exception
            ' If reading Type or SubType fails, the column falls back to String instead of failing
            ' the whole table.
            Return "System.String"
        End Try

    End Function


End Class
End Namespace
