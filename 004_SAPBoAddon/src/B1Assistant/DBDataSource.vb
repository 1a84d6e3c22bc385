' Shared helpers for SAP Business One UI DBDataSource objects: querying a data source by its
' current field or form-item values, appending rows that carry the next stepped line number,
' finding rows by key, building Insert and Delete SQL text from a row, and copying rows into
' System.Data tables or sorted DataViews. Every member of DBDataSource is Shared and works on the
' data source passed in. The Application and Company objects come from B1Connections once, in the
' shared constructor. FormatValuesToSQL turns field values into SQL literals for both SQL
' builders. The sort and table-copy methods share one field-type-to-column-type mapping and keep
' each row's original position in a leading dsOffset column.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports DataTable = System.Data.DataTable
Imports DataColumn = System.Data.DataColumn
Namespace B1Assistant
    ''' <summary>
    ''' Holds a pair of line identifiers. CanGo reports whether both have been set.
    ''' </summary>
    Public Class MoveMatrixRowResult
        Public sLineId As Object = Nothing
        Public dLineId As Object = Nothing

        Public Sub New()
            sLineId = Nothing
            dLineId = Nothing
        End Sub

        Public ReadOnly Property CanGo() As Boolean
            Get
                ' Uses the non-short-circuit And, so both references are tested. When either is
                ' Nothing the getter falls through and returns the Boolean default, False.
                If Not sLineId Is Nothing And Not dLineId Is Nothing Then
                    Return True
                End If
            End Get
        End Property

    End Class
    Public Class SortFilter
        Public filterField As Object
        Public filterValue As Object
    End Class
    ''' <summary>
    ''' Wraps a raw window handle so it can be passed where Windows Forms expects an IWin32Window,
    ''' for example as the owner of a dialog.
    ''' </summary>
    Public Class WindowWrapper
        Implements System.Windows.Forms.IWin32Window
        Private _hwnd As System.IntPtr
        Public Sub New(ByVal handle As System.IntPtr)
            _hwnd = handle
        End Sub
        Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return _hwnd
            End Get
        End Property
    End Class
    Public Class WinFormDialogSetting
        Public FileName As String
        Public Title As String
        Public Filter As String
    End Class
    ''' <summary>
    ''' Shared helpers operating on SAPbouiCOM.DBDataSource instances.
    ''' </summary>
    Public Class DBDataSource
        Public Shared SBOApp As SAPbouiCOM.Application
        Public Shared SBOCompany As SAPbobsCOM.Company

        ''' <summary>
        ''' Runs once, before the first use of any shared member. If B1Connections has no
        ''' Application or Company yet, the exception here becomes a TypeInitializationException,
        ''' and DBDataSource stays unusable for the rest of the application domain.
        ''' </summary>
        Shared Sub New()
            If B1Connections.CreateInstance().SBOApp Is Nothing Then Throw New System.Exception("Sbo Application Object is not initialized.")
            If B1Connections.CreateInstance().SBOCompany Is Nothing Then Throw New System.Exception("Sbo Company Object is not initialized.")
            SBOApp = B1Connections.CreateInstance().SBOApp
            SBOCompany = B1Connections.CreateInstance().SBOCompany
        End Sub

#Region "Search and Query"

        ''' <summary>
        ''' Filters dbds by the values its own fields hold at the current Offset, read before Query
        ''' replaces the contents. Example: for Fields {"DocEntry","U_X"}, where DocEntry is "5" and
        ''' U_X is blank, the query has the single condition DocEntry = 5.
        ''' </summary>
        Public Shared Sub QueryByFieldValues(dbds As SAPbouiCOM.DBDataSource, ByVal Fields() As String)

            Dim Table As String = "", Field As String = ""
            Dim oCon As SAPbouiCOM.Condition
            Dim CurValue As String
            Dim oCons = New SAPbouiCOM.Conditions
            Try
                For Each strField As String In Fields
                    ' Trailing padding is trimmed, so a value made only of spaces counts as blank
                    ' and adds no condition.
                    CurValue = dbds.GetValue(strField, dbds.Offset).TrimEnd()
                    If CurValue <> "" Then
                        oCon = oCons.Add()
                        oCon.Alias = strField
                        oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                        oCon.CondVal = CurValue
                        ' Each condition is linked to the next with AND. The last link is reset
                        ' below because nothing follows it.
                        oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
                    End If
                Next
                If oCons.Count > 0 Then
                    oCons.Item(oCons.Count - 1).Relationship = SAPbouiCOM.BoConditionRelationship.cr_NONE
                    ' When every field is blank there are no conditions, and the else branch runs
                    ' an unfiltered Query that loads all rows.
                    dbds.Query(oCons)
                Else
                    dbds.Query()
                End If
            Catch ex As System.Exception
                ' Any failure from GetValue or Query is rethrown with the original message kept
                ' and a fixed suffix appended.
                Throw New System.Exception(ex.Message + "by sa.")
            End Try
        End Sub

        ''' <summary>
        ''' Works like QueryByFieldValues, but takes each condition value from a form item and its
        ''' field alias from that item's data binding.
        ''' </summary>
        Public Shared Sub QueryByItemValues(dbds As SAPbouiCOM.DBDataSource, oform As SAPbouiCOM.Form, ByVal Items() As String)

            Dim Table As String = "", Field As String = ""
            Dim oCon As SAPbouiCOM.Condition
            Dim oItem As SAPbouiCOM.Item
            Dim CurValue As String
            Dim oCons = New SAPbouiCOM.Conditions
            Try
                For Each strItem As String In Items
                    oItem = oform.Items.Item(strItem)
                    Item.GetBindDataInf(oItem, Table, Field)
                    ' Only items whose Table, as left by Item.GetBindDataInf, equals
                    ' dbds.TableName contribute conditions. Items bound to other tables are
                    ' skipped silently.
                    If Table = dbds.TableName Then
                        CurValue = Item.GetValue(oItem)
                        If CurValue <> "" Then
                            oCon = oCons.Add()
                            oCon.Alias = Field
                            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                            oCon.CondVal = CurValue
                            oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
                        End If
                    End If
                Next
                If oCons.Count > 0 Then
                    oCons.Item(oCons.Count - 1).Relationship = SAPbouiCOM.BoConditionRelationship.cr_NONE
                    dbds.Query(oCons)
                Else
                    dbds.Query()
                End If
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message + "by sa.")
            End Try
        End Sub

#End Region

#Region "Add and Delete"

        ''' <summary>
        ''' Appends a row and gives it the next stepped number in FieldName, then returns that
        ''' number. An existing last row whose FieldName is blank is reused instead of inserting
        ''' another row. Example: with LineIds 1, 2 and blank, and StepValue 1, nothing is inserted,
        ''' Offset becomes 2, and the row gets 3.
        ''' </summary>
        Public Shared Function AddNewRecordTo(ByVal oform As SAPbouiCOM.Form, ByVal dbds As SAPbouiCOM.DBDataSource _
                                              , ByVal StepValue As Integer, Optional ByVal FieldName As String = "LineId") As Integer
            Try
                If dbds.Size > 0 Then
                    If dbds.GetValue(FieldName, dbds.Size - 1).TrimEnd() <> "" Then
                        dbds.InsertRecord(dbds.Size)
                    End If
                Else
                    dbds.InsertRecord(dbds.Size)
                End If

                ' Offset is moved to the last row so the SetValue calls below, and any later use
                ' of Offset by the caller, target the new or reused row.
                dbds.Offset = dbds.Size - 1
                Dim newValue As Integer = GetFieldNextValue(dbds, StepValue, FieldName)
                dbds.SetValue(FieldName, dbds.Offset, newValue)
                ' Tries to set the "Object" field to the form's business object type. Errors are
                ' swallowed, so data sources without that field still get their new row.
                Try
                    dbds.SetValue("Object", dbds.Offset, Form.GetBusinessObjectType(oform))
                Catch ex As Exception
                End Try
                Return newValue
            Catch ex As Exception
                Throw New System.Exception("add dbds row faild." + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Same append-or-reuse rule as the form overload, without the Object field. When VisOrder
        ''' names a field, that field receives the same number as FieldName.
        ''' </summary>
        Public Shared Function AddNewRecordTo(ByVal dbds As SAPbouiCOM.DBDataSource _
                                              , ByVal StepValue As Integer, FieldName As String, VisOrder As String) As Integer
            Try
                If dbds.Size > 0 Then
                    If dbds.GetValue(FieldName, dbds.Size - 1).TrimEnd() <> "" Then
                        dbds.InsertRecord(dbds.Size)
                    End If
                Else
                    dbds.InsertRecord(dbds.Size)
                End If
                dbds.Offset = dbds.Size - 1
                Dim newValue As Integer = GetFieldNextValue(dbds, StepValue, FieldName)
                dbds.SetValue(FieldName, dbds.Offset, newValue)
                If Not String.IsNullOrEmpty(VisOrder) Then
                    dbds.SetValue(VisOrder, dbds.Offset, newValue)
                End If

                Return newValue
            Catch ex As Exception
                Throw New System.Exception("add dbds row faild." + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Scans every row for the largest integer in FieldName, ignoring blank or non-numeric
        ''' values. It rounds that maximum down to a multiple of StepValue and adds one step.
        ''' Example: a maximum of 23 with step 10 gives Fix(2.3)*10+10 = 30. An empty source gives
        ''' StepValue.
        ''' </summary>
        Public Shared Function GetFieldNextValue(ByVal oDs As SAPbouiCOM.DBDataSource, ByVal StepValue As Integer, Optional ByVal FieldName As String = "LineId") As Integer
            Dim MaxNumber As Integer = 0, curNumber As Integer
            Dim i As Integer
            Try
                For i = 0 To oDs.Size - 1
                    If Integer.TryParse(oDs.GetValue(FieldName, i).TrimEnd, curNumber) Then
                        If MaxNumber < curNumber Then
                            MaxNumber = curNumber
                        End If
                    End If
                Next
                ' The / operator gives a Double, and Fix truncates toward zero, so existing
                ' numbers that are not on the step grid still produce a value above the maximum.
                Return Fix(MaxNumber / StepValue) * StepValue + StepValue
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same rounding as GetFieldNextValue, but always on LineId. Any failure, such as a
        ''' non-numeric LineId that CInt cannot convert, yields -1 instead of an exception.
        ''' </summary>
        Public Shared Function GetNextLineId(ByVal oDs As SAPbouiCOM.DBDataSource, ByVal StepValue As Integer) As Integer
            Dim MaxNumber As Integer = 0
            Dim i As Integer
            Try
                For i = 0 To oDs.Size - 1
                    If oDs.GetValue("LineId", i).ToString.TrimEnd <> "" Then
                        If MaxNumber < CInt(oDs.GetValue("LineId", i)) Then
                            MaxNumber = CInt(oDs.GetValue("LineId", i))
                        End If
                    End If
                Next
                Return Fix(MaxNumber / StepValue) * StepValue + StepValue
            Catch ex As Exception
                Return (-1)
            End Try
        End Function

        ''' <summary>
        ''' Has no declared return type, so it returns Object. That is the business object type as a
        ''' string, or the Integer -1 when the type text is empty or reading it throws.
        ''' </summary>
        Public Shared Function GetObjectType(ByVal oform As SAPbouiCOM.Form)
            Try
                If Not oform.BusinessObject.Type.ToString() = "" Then
                    Return oform.BusinessObject.Type.ToString()
                End If
                Return (-1)
            Catch ex As System.Exception
                Return (-1)
            End Try
        End Function

        ''' <summary>
        ''' Finds the dbds row whose KeyField, with trailing spaces trimmed, equals the KeyCol cell
        ''' of matrix row mtxRow. It returns that row's value for the field that ValueCol is bound
        ''' to, and throws if no row matches.
        ''' </summary>
        Public Shared Function GetMatrixCellOfValue(mtx As SAPbouiCOM.Matrix, _
            mtxRow As Integer, KeyCol As String, ValueCol As String, _
            dbds As SAPbouiCOM.DBDataSource, Optional KeyField As String = "LineId") As Object

            Dim mtxKeyValue As Object = Matrix.GetCellValue(mtx, KeyCol, mtxRow)

            Dim i As Integer
            For i = 0 To dbds.Size - 1
                If dbds.GetValue(KeyField, i).TrimEnd = mtxKeyValue.ToString Then
                    ' The value comes from the data source, not from the matrix cell, so it
                    ' reflects dbds even if the matrix shows something different.
                    Return dbds.GetValue(mtx.Columns.Item(ValueCol).DataBind.Alias, i)
                End If
            Next
            Throw New System.Exception("Not found mtx row.")
        End Function

        ''' <summary>
        ''' Stamps the current user sign and the server date and time into the row at dbds.Offset.
        ''' Callers must position Offset first.
        ''' </summary>
        Public Shared Sub SetValuesOfUserDateTime(dbds As SAPbouiCOM.DBDataSource _
                                             , Optional UserField As String = "U_UpdateUser" _
                                             , Optional DataField As String = "U_UpdateDate" _
                                             , Optional TimeField As String = "U_UpdateTime")


            With dbds
                .SetValue(UserField, .Offset, B1Application.GetCurentUserSign())
                .SetValue(DataField, .Offset, B1Application.GetServerDatedbds())
                .SetValue(TimeField, .Offset, B1Application.GetServerTimedbds())
            End With
        End Sub

#End Region


#Region "Convert values dbds vs sql"


        ''' <summary>
        ''' Returns the first row offset whose KeyField equals mtxKeyValue as text, or -1 when
        ''' nothing matches or a read fails. The stored value is compared without trimming, so
        ''' padded values must match exactly.
        ''' </summary>
        Public Shared Function GetMatrixOfOffset(dbds As SAPbouiCOM.DBDataSource, mtxKeyValue As Object, KeyField As Object) As Integer
            Dim i As Integer
            Try
                For i = 0 To dbds.Size - 1
                    If dbds.GetValue(KeyField, i) = mtxKeyValue.ToString Then
                        Return i
                    End If
                Next
                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Linear, exact-case search over field names. It throws "not found." when no field
        ''' matches.
        ''' </summary>
        Public Shared Function GetFieldIndexByFieldName(dbds As SAPbouiCOM.DBDataSource, FieldName As String) As Integer
            Dim i As Integer
            Try
                For i = 0 To dbds.Fields.Count - 1
                    If dbds.Fields.Item(i).Name = FieldName Then
                        Return i
                    End If
                Next
                Throw New System.Exception("not found.")
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Finds a row whose KeyField equals KeyValue, skipping row meLine unless it is -1. Count 0
        ''' returns the last match, Count -1 the first, and a positive Count the Count-th match.
        ''' Example: matches at rows 1, 3 and 5 with meLine 3 give 5 for Count 0, 1 for Count -1,
        ''' and 5 for Count 2. The result is -1 when no row qualifies.
        ''' </summary>
        Public Shared Function GetValueOfLine(dbds As SAPbouiCOM.DBDataSource, KeyField As String, KeyValue As String _
                                              , Optional ByVal meLine As Integer = -1 _
                                              , Optional ByVal Count As Integer = 0) As Integer
            Dim i As Integer, counter As Integer
            Dim retval As Integer = -1
            Try
                For i = 0 To dbds.Size - 1
                    If dbds.GetValue(KeyField, i).ToString = KeyValue.ToString Then
                        If meLine <> (-1) Then
                            If meLine <> i Then
                                If Count = 0 Then
                                    retval = i
                                Else
                                    ' Count -1 stops at the first qualifying row. The counter path
                                    ' below is never reached for it.
                                    If Count = (-1) Then
                                        retval = i
                                        Exit For
                                    End If
                                    counter += 1
                                    If counter = Count Then
                                        retval = i
                                        Exit For
                                    End If
                                End If
                            End If
                        Else
                            If Count = 0 Then
                                retval = i
                            Else
                                If Count = (-1) Then
                                    retval = i
                                    Exit For
                                End If
                                ' Other negative counts never equal the counter, which only rises
                                ' from 1. They therefore return -1.
                                counter += 1
                                If counter = Count Then
                                    retval = i
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
                Return retval
            Catch ex As System.Exception
                Throw New System.Exception("faild found value in dbds." + ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Builds "Insert Into [table] (f1,...) Values (v1,...)" for one row, with values formatted
        ''' by FormatValuesToSQL. After the loop, i equals Fields.Count-1, so the last field is
        ''' written once with the closing parenthesis. Example: with three fields, the loop covers 0
        ''' and 1 and the tail adds field 2.
        ''' </summary>
        Public Shared Function ReturnInsertSQL(dbds As SAPbouiCOM.DBDataSource, Row As Integer) As String
            Dim Sql As String = "Insert Into [" + dbds.TableName + "] ("
            Dim Values As String = " Values ("
            Dim i As Integer
            Try

                ' With one field the loop does not run and i stays 0. With zero fields, Item(0)
                ' fails and the catch wraps the error.
                For i = 0 To dbds.Fields.Count - 2
                    Sql += dbds.Fields.Item(i).Name + ","
                    Values += FormatValuesToSQL(dbds.Fields.Item(i), dbds.GetValue(i, Row)) + ","
                Next
                Sql += dbds.Fields.Item(i).Name + ") "
                Values += FormatValuesToSQL(dbds.Fields.Item(i), dbds.GetValue(i, Row)) + ") "
                Return Sql + Values
            Catch ex As Exception
                Throw New System.Exception("faild create insert sql string faild." + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Builds "Delete From [table] Where k1 = v1 and k2 = v2", reading each key's value and
        ''' type from the same-named field of dbds at Row. An empty KeyFields array fails on
        ''' KeyFields(0) and is wrapped by the catch.
        ''' </summary>
        Public Shared Function ReturnDeleteSQL(dbds As SAPbouiCOM.DBDataSource, Row As Integer, KeyFields() As String) As String
            Dim Sql As String = "Delete From [" + dbds.TableName + "] "
            Dim Condition As String = " Where "
            Dim i As Integer
            Try
                For i = 0 To KeyFields.Length - 2
                    Condition += KeyFields(i) + " = " + FormatValuesToSQL(dbds.Fields.Item(KeyFields(i)), dbds.GetValue(KeyFields(i), Row)) + " and "
                Next
                Condition += KeyFields(i) + " = " + FormatValuesToSQL(dbds.Fields.Item(KeyFields(i)), dbds.GetValue(KeyFields(i), Row)) + " "

                Return Sql + Condition
            Catch ex As Exception
                Throw New System.Exception("faild create delete sql string faild." + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Deletes from DeleteTableName, pairing KeyFields and ValuesFields by position.
        ''' KeyFields(i) is the column name in the target table, and the value and field type come
        ''' from the dbds field ValuesFields(i). ValuesFields must be at least as long as KeyFields.
        ''' </summary>
        Public Shared Function ReturnDeleteSQL(DeleteTableName As String, KeyFields() As String, dbds As SAPbouiCOM.DBDataSource, Row As Integer, ValuesFields() As String) As String
            Dim Sql As String = "Delete From [" + DeleteTableName + "] "
            Dim Condition As String = " Where "
            Dim i As Integer
            Try
                For i = 0 To KeyFields.Length - 2
                    Condition += KeyFields(i) + " = " + FormatValuesToSQL(dbds.Fields.Item(ValuesFields(i)), dbds.GetValue(ValuesFields(i), Row)) + " and "
                Next
                Condition += KeyFields(i) + " = " + FormatValuesToSQL(dbds.Fields.Item(ValuesFields(i)), dbds.GetValue(ValuesFields(i), Row)) + " "

                Return Sql + Condition
            Catch ex As Exception
                Throw New System.Exception("faild create delete sql string faild." + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Converts one field value into SQL literal text based on the field's type. Blank or
        ''' space-only values become unquoted Null whatever the type.
        ''' </summary>
        Public Shared Function FormatValuesToSQL(dbdsField As SAPbouiCOM.Field, Values As Object) As String
            Dim Year As String, Month As String, Day As String
            Try
                If Values.ToString.TrimEnd = "" Then '2011-9-29
                    Return "Null"
                End If
                Select Case dbdsField.Type
                    Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                        'Because of unicode converting in server , we have to add 'N' in the sql string .2011-4-29
                        Return "N'" + Values.ToString.TrimEnd.Replace("'", "''") + "'"
                    Case SAPbouiCOM.BoFieldsType.ft_Date
                        ' Only 8-character dates are treated as YYYYMMDD and rewritten as quoted
                        ' 'YYYY-MM-DD'. Any other size is returned as is, unquoted.
                        If dbdsField.Size <> 8 Then
                            Return Values
                        End If
                        Year = Values.ToString.TrimEnd.Substring(0, 4)
                        Month = Values.ToString.TrimEnd.Substring(4, 2)
                        Day = Values.ToString.TrimEnd.Substring(6, 2)
                        Return "'" + Year + "-" + Month + "-" + Day + "'"
                    ' Float values pass through Convert.ToDecimal with the invariant culture, so a
                    ' non-numeric value throws and is wrapped below.
                    Case SAPbouiCOM.BoFieldsType.ft_Float
                        Return Convert.ToDecimal(Values, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Case SAPbouiCOM.BoFieldsType.ft_NotDefined
                        'Because of unicode converting in server , we have to add 'N' in the sql string .2011-4-29
                        Return "N'" + Values.ToString.TrimEnd.Replace("'", "''") + "'"
                    Case SAPbouiCOM.BoFieldsType.ft_Integer
                        ' Integer values are returned unquoted and unchanged. The Object is
                        ' converted to String on return.
                        Return Values
                    Case SAPbouiCOM.BoFieldsType.ft_Text
                        'Because of unicode converting in server , we have to add 'N' in the sql string .2011-4-29
                        Return "N'" + Values.ToString.TrimEnd.Replace("'", "''") + "'"
                    Case Else
                        'Because of unicode converting in server , we have to add 'N' in the sql string .2011-4-29
                        Return "N'" + Values.ToString.TrimEnd.Replace("'", "''") + "'"
                End Select
            Catch ex As Exception
                Throw New System.Exception("faild format dbds value to sql." + ex.Message)
            End Try
        End Function

#End Region

#Region "Sort DBDatasource"

        ''' <summary>
        ''' Copies every row into a DataTable with a dsOffset column plus one typed column per sort
        ''' field, and returns its DefaultView sorted by those fields. The caller reads dsOffset
        ''' from each DataRowView, in view order, to visit dbds rows in sorted order.
        ''' </summary>
        Public Shared Function SortFieldValues(ByVal dbds As SAPbouiCOM.DBDataSource, ByVal sortFields() As SortField) As DataView
            Dim OrderField As String = ""
            Dim Fieldname As String
            Dim retDt As DataTable
            Dim col As DataColumn
            Dim dr As DataRow
            Dim dv As DataView

            Dim dsOffset As Integer, scolIndex As Integer
            Dim sortField As SortField
            Dim tmpDecInt As Decimal

            Try
                retDt = New DataTable
                col = New DataColumn
                col.ColumnName = "dsOffset"
                col.DataType = System.Type.GetType("System.Int32")
                retDt.Columns.Add(col)
                ' A duplicate sort field name makes Columns.Add throw, and the catch below wraps
                ' that error.
                For Each sortField In sortFields
                    col = New DataColumn
                    col.ColumnName = sortField.SortFieldName
                    '类型转换
                    Select Case dbds.Fields.Item(sortField.SortFieldName).Type
                        Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                            col.DataType = System.Type.GetType("System.String")
                        ' Date fields become string columns, so they sort by their text.
                        Case SAPbouiCOM.BoFieldsType.ft_Date
                            col.DataType = System.Type.GetType("System.String")
                        Case SAPbouiCOM.BoFieldsType.ft_Float
                            col.DataType = System.Type.GetType("System.Decimal")
                        Case SAPbouiCOM.BoFieldsType.ft_Integer
                            col.DataType = System.Type.GetType("System.Int32")
                        Case Else
                            col.DataType = System.Type.GetType("System.String")
                    End Select
                    retDt.Columns.Add(col)

                    ' Builds "Name SortType" pairs joined by commas. The trailing comma is removed
                    ' below. With no sort fields the Sort string stays empty and the view keeps
                    ' dbds order.
                    OrderField = OrderField + sortField.SortFieldName + " " + sortField.SortType.ToString + ","
                Next
                If sortFields.Length > 0 Then
                    OrderField = OrderField.Substring(0, OrderField.Length - 1)
                End If
                For dsOffset = 0 To dbds.Size - 1
                    dr = retDt.NewRow()
                    dr.Item(0) = dsOffset
                    For scolIndex = 1 To retDt.Columns.Count - 1
                        Fieldname = retDt.Columns.Item(scolIndex).ColumnName
                        If retDt.Columns(scolIndex).DataType Is System.Type.GetType("System.Decimal") _
                        Or retDt.Columns(scolIndex).DataType Is System.Type.GetType("System.Int32") Then
                            ' Decimal.TryParse uses the current culture. Values that do not parse,
                            ' including blanks, are stored as 0 and sort with zeros.
                            If Decimal.TryParse(dbds.GetValue(Fieldname, dsOffset), tmpDecInt) Then
                                dr.Item(scolIndex) = tmpDecInt
                            Else
                                dr.Item(scolIndex) = 0
                            End If
                        Else
                            ' An empty text value is stored as 0, which the string column keeps as
                            ' "0".
                            If String.IsNullOrEmpty(dbds.GetValue(Fieldname, dsOffset)) Then
                                dr.Item(scolIndex) = 0
                            Else
                                dr.Item(scolIndex) = dbds.GetValue(Fieldname, dsOffset)
                            End If
                        End If
                    Next
                    retDt.Rows.Add(dr)
                Next
                dv = retDt.DefaultView
                dv.Sort = OrderField
                Return dv
            Catch ex As Exception
                Throw New System.Exception("faild sort dbds field values." + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Same as the other overload, but only the row offsets listed in Lines are copied, in the
        ''' given order. Here empty text values are stored as they are, not replaced with 0.
        ''' </summary>
        Public Shared Function SortFieldValues(ByVal dbds As SAPbouiCOM.DBDataSource, ByVal sortFields() As SortField, ByVal Lines() As Integer) As DataView
            Dim OrderField As String = ""
            Dim Fieldname As String
            Dim retDt As DataTable
            Dim col As DataColumn
            Dim dr As DataRow
            Dim dv As DataView

            Dim dsOffset As Integer, scolIndex As Integer
            Dim sortField As SortField
            Dim tmpDecInt As Decimal
            Try
                retDt = New DataTable
                col = New DataColumn
                col.ColumnName = "dsOffset"
                col.DataType = System.Type.GetType("System.Int32")
                retDt.Columns.Add(col)
                For Each sortField In sortFields
                    col = New DataColumn
                    col.ColumnName = sortField.SortFieldName
                    '类型转换
                    Select Case dbds.Fields.Item(sortField.SortFieldName).Type
                        Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                            col.DataType = System.Type.GetType("System.String")
                        Case SAPbouiCOM.BoFieldsType.ft_Date
                            col.DataType = System.Type.GetType("System.String")
                        Case SAPbouiCOM.BoFieldsType.ft_Float
                            col.DataType = System.Type.GetType("System.Decimal")
                        Case SAPbouiCOM.BoFieldsType.ft_Integer
                            col.DataType = System.Type.GetType("System.Int32")
                        Case Else
                            col.DataType = System.Type.GetType("System.String")
                    End Select
                    retDt.Columns.Add(col)

                    OrderField = OrderField + sortField.SortFieldName + " " + sortField.SortType.ToString + ","
                Next
                If sortFields.Length > 0 Then
                    OrderField = OrderField.Substring(0, OrderField.Length - 1)
                End If
                For Each dsOffset In Lines
                    dr = retDt.NewRow()
                    dr.Item(0) = dsOffset
                    For scolIndex = 1 To retDt.Columns.Count - 1
                        Fieldname = retDt.Columns.Item(scolIndex).ColumnName
                        If retDt.Columns(scolIndex).DataType Is System.Type.GetType("System.Decimal") _
                        Or retDt.Columns(scolIndex).DataType Is System.Type.GetType("System.Int32") Then
                            If Decimal.TryParse(dbds.GetValue(Fieldname, dsOffset), tmpDecInt) Then
                                dr.Item(scolIndex) = tmpDecInt
                            Else
                                dr.Item(scolIndex) = 0
                            End If
                        Else
                            dr.Item(scolIndex) = dbds.GetValue(Fieldname, dsOffset)
                        End If
                    Next
                    retDt.Rows.Add(dr)
                Next
                dv = retDt.DefaultView
                dv.Sort = OrderField
                Return dv
            Catch ex As Exception
                Throw New System.Exception("faild sort dbds field values." + ex.Message)
            End Try
        End Function
#End Region

#Region "Convert DBDatasource to .Net DataTable"
        ''' <summary>
        ''' Copies every field of every row into a new DataTable. Column scolixD holds field
        ''' scolixD-1, after the leading dsOffset column that records the row's original position.
        ''' Numeric fields that do not parse become 0.
        ''' </summary>
        Public Shared Function ReturnDotNetDataTable(dbds As SAPbouiCOM.DBDataSource) As DataTable
            Dim oColumn As DataColumn
            Dim oRow As DataRow
            Dim stempy As Integer
            Dim scolixD As Integer
            Dim tmpDecInt As Decimal
            Dim dtRet As DataTable
            Try
                dtRet = New DataTable
                oColumn = New DataColumn
                oColumn.ColumnName = "dsOffset"
                oColumn.DataType = System.Type.GetType("System.Int32")
                dtRet.Columns.Add(oColumn)

                For scolixD = 0 To dbds.Fields.Count - 1
                    oColumn = New DataColumn
                    oColumn.ColumnName = dbds.Fields.Item(scolixD).Name

                    Select Case dbds.Fields.Item(scolixD).Type
                        Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                            oColumn.DataType = System.Type.GetType("System.String")
                        Case SAPbouiCOM.BoFieldsType.ft_Date
                            oColumn.DataType = System.Type.GetType("System.String")
                        Case SAPbouiCOM.BoFieldsType.ft_Float
                            oColumn.DataType = System.Type.GetType("System.Decimal")
                        Case SAPbouiCOM.BoFieldsType.ft_Integer
                            oColumn.DataType = System.Type.GetType("System.Int32")
                        Case Else
                            oColumn.DataType = System.Type.GetType("System.String")
                    End Select
                    dtRet.Columns.Add(oColumn)
                Next

                For stempy = 0 To dbds.Size - 1
                    oRow = dtRet.NewRow()
                    oRow.Item(0) = stempy
                    For scolixD = 1 To dtRet.Columns.Count - 1
                        If dtRet.Columns(scolixD).DataType Is System.Type.GetType("System.Decimal") _
                        Or dtRet.Columns(scolixD).DataType Is System.Type.GetType("System.Int32") Then
                            If Decimal.TryParse(dbds.GetValue(scolixD - 1, stempy), tmpDecInt) Then
                                oRow.Item(scolixD) = tmpDecInt
                            Else
                                oRow.Item(scolixD) = 0
                            End If
                        Else
                            oRow.Item(scolixD) = dbds.GetValue(scolixD - 1, stempy)
                        End If
                    Next
                    dtRet.Rows.Add(oRow)
                Next
                Return dtRet
            Catch ex As Exception
                ' Any failure is rethrown with this fixed message only. The inner exception's
                ' message is not included.
                Throw New System.Exception("faild create .net datatable.")
            End Try

        End Function
        ''' <summary>
        ''' Like the full copy, but only for the listed Fields, which may be names or indexes since
        ''' they are Objects. Each column is named after the field's real Name, while values are
        ''' read through the original Fields entry.
        ''' </summary>
        Public Shared Function ReturnDotNetDataTable(dbds As SAPbouiCOM.DBDataSource, Fields() As Object) As DataTable
            Dim oColumn As DataColumn
            Dim oRow As DataRow
            Dim stempy As Integer
            Dim scolixD As Integer
            Dim tmpDecInt As Decimal
            Dim dtRet As DataTable
            Dim strFieldName As Object
            Try
                dtRet = New DataTable
                oColumn = New DataColumn
                oColumn.ColumnName = "dsOffset"
                oColumn.DataType = System.Type.GetType("System.Int32")
                dtRet.Columns.Add(oColumn)

                For Each strFieldName In Fields
                    oColumn = New DataColumn
                    oColumn.ColumnName = dbds.Fields.Item(strFieldName).Name

                    Select Case dbds.Fields.Item(strFieldName).Type
                        Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                            oColumn.DataType = System.Type.GetType("System.String")
                        Case SAPbouiCOM.BoFieldsType.ft_Date
                            oColumn.DataType = System.Type.GetType("System.String")
                        Case SAPbouiCOM.BoFieldsType.ft_Float
                            oColumn.DataType = System.Type.GetType("System.Decimal")
                        Case SAPbouiCOM.BoFieldsType.ft_Integer
                            oColumn.DataType = System.Type.GetType("System.Int32")
                        Case Else
                            oColumn.DataType = System.Type.GetType("System.String")
                    End Select
                    dtRet.Columns.Add(oColumn)
                Next

                For stempy = 0 To dbds.Size - 1
                    oRow = dtRet.NewRow()
                    oRow.Item(0) = stempy
                    For scolixD = 1 To dtRet.Columns.Count - 1
                        If dtRet.Columns(scolixD).DataType Is System.Type.GetType("System.Decimal") _
                        Or dtRet.Columns(scolixD).DataType Is System.Type.GetType("System.Int32") Then
                            If Decimal.TryParse(dbds.GetValue(Fields(scolixD - 1), stempy), tmpDecInt) Then
                                oRow.Item(scolixD) = tmpDecInt
                            Else
                                oRow.Item(scolixD) = 0
                            End If
                        Else
                            oRow.Item(scolixD) = dbds.GetValue(Fields(scolixD - 1), stempy)
                        End If
                    Next
                    dtRet.Rows.Add(oRow)
                Next
                Return dtRet
            Catch ex As Exception
                Throw New System.Exception("faild create .net datatable.")
            End Try

        End Function
#End Region

    End Class
End Namespace
