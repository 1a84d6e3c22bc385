' Extends the ADO.NET DataTable so it can be filled from, and keyed like, an SAP Business One
' user-defined table reached through a SAPbobsCOM Company. The full constructor can read the
' column layout with an empty query. It then looks up the table's object type in OUTB and sets
' PrimaryKey from that type; for document tables it also attaches a DocEntry code rule that
' numbers new rows. SetValues loads rows from a Recordset or a SQL string by field position, and
' AddNewRow, RowItem and Select give typed access to B1DataRow rows. Columns must be loaded before
' the type lookup, because setPrimaryKey does nothing while the table has no columns.
#Region "Imports"

Imports SAPbobsCOM
Imports System.Data.SqlTypes

#End Region

Namespace B1Data

    Public Class B1DataTable
        Inherits DataTable
        Implements IB1DataTable

#Region "公共成员"

        ''' <summary>
        ''' sap b1 对象连接信息
        ''' </summary>
        ''' <remarks></remarks>
        Public SboCompany As SAPbobsCOM.Company

#End Region

#Region "私有成员"

        ''' <summary>
        ''' 当前DataTable中所有Column Name串联
        ''' </summary>
        ''' <remarks></remarks>
        Private _FieldNamesStr As String = ""
        ''' <summary>
        ''' 实例string所属的组件及实例名称。
        ''' 定义为Object类型，主要是考虑兼容各种组件以及非组件实例。
        ''' 也是为了兼容各种实例变化，但要注意非组件实例需要实现Name属性。
        ''' </summary>
        ''' <remarks></remarks>
        Private _Owner As Object

        ''' <summary>
        ''' 当前DataTable的所代表的UDT的TableType
        ''' </summary>
        ''' <remarks></remarks>
        Private _TableType As BoUTBTableType
        Private _MaxDocEntry As Integer

        ''' <summary>
        ''' SAP UDT定义SecondCodeRule
        ''' </summary>
        ''' <remarks></remarks>
        Private _SecondCodeRule As CodeRule
        ''' <summary>
        ''' SAP UDT定义PrimaryKeyRule
        ''' </summary>
        ''' <remarks></remarks>
        Private _PrimaryKeyRule As CodeRule

#End Region

#Region "构造函数"

        ''' <summary>
        ''' This constructor leaves the columns empty and never runs the OUTB lookup. TableType
        ''' therefore keeps the enum's default value, no PrimaryKey is set, and PrimaryKeyRule stays
        ''' Nothing unless it is assigned later.
        ''' </summary>
        Public Sub New(ByVal TableName As String, ByVal B1Company As SAPbobsCOM.Company)
            MyBase.New(TableName)

            Me.SboCompany = B1Company
        End Sub

        ''' <summary>
        ''' Owner is only stored here so callers can read it back through the Owner property.
        ''' CreateColumn decides whether the table schema is fetched now or left for a later
        ''' GetColumns or SetValues call.
        ''' </summary>
        Public Sub New(ByVal TableName As String, B1Company As SAPbobsCOM.Company, ByVal Owner As Object, Optional ByVal CreateColumn As Boolean = False)
            MyBase.New(TableName)

            Me.SboCompany = B1Company
            _Owner = Owner

            ' GetColumns must run before getTableType. setPrimaryKey, which getTableType calls at
            ' its end, returns early on a table with no columns, so with CreateColumn False the
            ' type is still read but no key is set.
            If CreateColumn = True Then
                GetColumns()
            End If

            getTableType()
        End Sub

#End Region

#Region "公共属性"

        ''' <summary>
        ''' 第二主键值生成规则
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SecondKeyRule() As CodeRule
            Get
                Return _SecondCodeRule
            End Get
            Set(ByVal value As CodeRule)
                _SecondCodeRule = value
            End Set
        End Property

        ''' <summary>
        ''' 第一主键值生成规则
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property PrimaryKeyRule() As CodeRule
            Get
                Return _PrimaryKeyRule
            End Get
            Set(ByVal value As CodeRule)
                _PrimaryKeyRule = value
            End Set
        End Property

        ''' <summary>
        ''' 获取DataTable中所有字段表达式
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ColumnsString() As String
            Get
                Return getColumnNames(",")
            End Get
        End Property

        ''' <summary>
        ''' 获取下一个主键值
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property NextPrimaryKeyValue() As Object
            Get
                ' Only document tables get a rule from setPrimaryKey, so other table types read
                ' Nothing here. Reading this property calls NextCode, which advances the rule's
                ' counter when AutoRecordCode is on, so each read can use up a number.
                If Me._PrimaryKeyRule Is Nothing Then
                    Return Nothing
                Else
                    Return _PrimaryKeyRule.NextCode
                End If
            End Get
        End Property

        ''' <summary>
        ''' 获取下一个第二主键值
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property NextSecondKeyValue() As Object
            Get
                ' This stays Nothing until SecondKeyRule is assigned; this class never sets a
                ' second rule itself.
                If Me._SecondCodeRule Is Nothing Then
                    Return Nothing
                Else
                    Return _SecondCodeRule.NextCode
                End If
            End Get
        End Property

        ''' <summary>
        ''' 所属对象
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Owner() As Object
            Get
                Return _Owner
            End Get
        End Property

#End Region

#Region "公共方法"

        ''' <summary>
        ''' 获取表的所有列属性
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GetColumns()
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Dim rsField As SAPbobsCOM.Field = Nothing
            ' TOP 0 returns no rows but still carries the full field list, which is all
            ' GetRecordsetColumns needs. The table name goes inside square brackets, so any ']' in
            ' it is doubled to keep the identifier closed.
            Dim strSQL As String = "select top 0 * from dbo.[%0]"

            Try
                ' A table with no name cannot be queried, so the error is raised before any COM
                ' object is created.
                If String.IsNullOrEmpty(Me.TableName) Then
                    Throw New Exception("no tablename.")
                End If

                rs = SboCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
                rs.DoQuery(strSQL.Replace("%0", Me.TableName.Replace("]", "]]")))
                GetRecordsetColumns(rs)
            Catch ex As Exception
                ' The error is rethrown unchanged. The Finally block still releases the COM
                ' recordset whether the query succeeded or failed.
                Throw
            Finally
                If Not rsField Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(rsField) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(rsField)
                End If
                If Not rs Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(rs) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(rs)
                End If
            End Try

        End Sub

        ''' <summary>
        ''' 根据Recordset生成DataTable的列
        ''' </summary>
        ''' <param name="oRs">保存TableStruct的Recordset对象，每一行表示一个列描述</param>
        ''' <remarks></remarks>
        Private Sub GetRecordsetColumns(ByVal oRs As SAPbobsCOM.Recordset)
            Dim nField As Integer, nValue As Integer
            Dim objColumn As B1DataColumn
            Dim rsField As SAPbobsCOM.Field
            Dim rsValue As SAPbobsCOM.ValidValue
            Dim rsValues As SAPbobsCOM.ValidValues

            Try
                _FieldNamesStr = ""

                ' Columns are added in recordset field order. SetValues later fills rows by
                ' ordinal position, so this order is what ties values to columns. A field whose
                ' name already exists in Columns makes Columns.Add throw.
                For nField = 0 To oRs.Fields.Count - 1
                    rsField = oRs.Fields.Item(nField)

                    objColumn = New B1DataColumn
                    objColumn.ColumnName = rsField.Name
                    ' The type name from GetFieldDotNetTypeSign is resolved with Type.GetType.
                    ' Every name it can return is a core System type, so the lookup needs no
                    ' assembly-qualified name.
                    objColumn.DataType = System.Type.GetType(Me.GetFieldDotNetTypeSign(rsField))
                    Columns.Add(objColumn)

                    rsValues = rsField.ValidValues
                    ' Each SAP value/description pair on the field is copied onto the column's
                    ' ValidValues list, in the order the recordset returns them.
                    For nValue = 0 To rsValues.Count - 1
                        rsValue = rsValues.Item(nValue)
                        objColumn.ValidValues.Add(rsValue.Value, rsValue.Description)
                    Next
                    ' Empty defaults are skipped, so the column keeps DataColumn's own default. A
                    ' non-empty default string is assigned, and DataColumn converts it to the
                    ' column's data type.
                    If Not String.IsNullOrEmpty(rsField.DefaultValue) Then
                        objColumn.DefaultValue = rsField.DefaultValue
                    End If
                Next

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' 获取ADO.net中默认字段类型
        ''' </summary>
        ''' <param name="rsField"></param>
        ''' <returns></returns>
        ''' <remarks>因为从系统获取的数据是ElementType_SubType，为了区别EDMX【Database first】中的生成的数据，必须进行识别处理，否则易出现掉字段的情况</remarks>
        Private Function GetFieldDotNetTypeSign(ByVal rsField As SAPbobsCOM.Field) As String
            Dim DotNetTypeSign As String
            Try

                ' Maps the SAP field type and subtype to a .NET type name. Alpha and Memo always
                ' give String, Float always gives Decimal and Numeric always gives Int32. Date
                ' gives DateTime with no subtype, Int32 with the time subtype and String for any
                ' other subtype, and any other field type gives String. Example: a db_Float field
                ' with st_Price yields "System.Decimal".
                Select Case rsField.Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        Select Case rsField.SubType
                            Case BoFldSubTypes.st_None
                                DotNetTypeSign = "System.String"
                            Case BoFldSubTypes.st_Address
                                DotNetTypeSign = "System.String"
                            Case BoFldSubTypes.st_Phone
                                DotNetTypeSign = "System.String"
                            Case BoFldSubTypes.st_Image
                                DotNetTypeSign = "System.String"
                            Case Else
                                DotNetTypeSign = "System.String"
                        End Select
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        Select Case rsField.SubType
                            Case BoFldSubTypes.st_None
                                DotNetTypeSign = "System.DateTime"
                            ' Time fields become an Int32 column rather than a DateTime column.
                            Case BoFldSubTypes.st_Time
                                DotNetTypeSign = "System.Int32"
                            Case Else
                                DotNetTypeSign = "System.String"
                        End Select
                    Case SAPbobsCOM.BoFieldTypes.db_Memo
                        Select Case rsField.SubType
                            Case BoFldSubTypes.st_None
                                DotNetTypeSign = "System.String"
                            Case BoFldSubTypes.st_Link
                                DotNetTypeSign = "System.String"
                            Case Else
                                DotNetTypeSign = "System.String"
                        End Select
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        Select Case rsField.SubType
                            Case BoFldSubTypes.st_Measurement
                                DotNetTypeSign = "System.Decimal"
                            Case BoFldSubTypes.st_Percentage
                                DotNetTypeSign = "System.Decimal"
                            Case BoFldSubTypes.st_Price
                                DotNetTypeSign = "System.Decimal"
                            Case BoFldSubTypes.st_Quantity
                                DotNetTypeSign = "System.Decimal"
                            Case BoFldSubTypes.st_Rate
                                DotNetTypeSign = "System.Decimal"
                            Case Else
                                DotNetTypeSign = "System.Decimal"
                        End Select
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        Select Case rsField.SubType
                            Case BoFldSubTypes.st_None
                                DotNetTypeSign = "System.Int32"
                            Case Else
                                DotNetTypeSign = "System.Int32"
                        End Select
                    Case Else
                        DotNetTypeSign = "System.String"
                End Select
            Catch ex As Exception
                ' Any failure while reading Type or SubType falls back to String, so column
                ' creation carries on.
                DotNetTypeSign = "System.String"
            End Try

            Return DotNetTypeSign
        End Function

        ''' <summary>
        ''' 获取数据转换成数据库语法
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetRowsToDbSQL() As String
            Dim strRowSQL As String = ""

            Try
                Return Nothing

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' 根据Recordset初始化表的内容
        ''' </summary>
        ''' <param name="rs">Recordset记录集</param>
        ''' <remarks></remarks>
        Public Sub SetValues(ByVal rs As SAPbobsCOM.Recordset)
            Dim rowNew As DataRow
            Dim nField As Integer
            Dim objRowField As Object

            Try
                ' When the table has no columns yet, they are built from this recordset, so the
                ' schema follows the query's field list.
                If Me.Columns.Count = 0 Then GetRecordsetColumns(rs)
                While Not rs.EoF
                    ' AddNewRow has already added the row to Rows and, for document tables, given
                    ' it a DocEntry from the code rule. The loop below then overwrites every
                    ' field, DocEntry included, by ordinal position, so the recordset must have
                    ' the same fields in the same order as Columns.
                    rowNew = AddNewRow()
                    For nField = 0 To rs.Fields.Count - 1
                        objRowField = rs.Fields.Item(nField).Value
                        rowNew(nField) = objRowField
                    Next

                    rs.MoveNext()

                    'set tables keys or refresh
                    If Me.TableType = BoUTBTableType.bott_Document Then
                        If Not PrimaryKeyRule Is Nothing Then
                            ' RefreshCurrenCode only ever raises the rule's current code. After
                            ' loading, the counter is at least the largest DocEntry read, so later
                            ' AddNewRow calls number above the existing rows. Example: loaded rows
                            ' with DocEntry 5 and 9 leave the counter at 9 or more.
                            PrimaryKeyRule.RefreshCurrenCode(rowNew("DocEntry"))
                        End If
                    End If

                    ' AcceptChanges marks the loaded row Unchanged, so rows read from the database
                    ' do not show up as pending inserts to anything that checks RowState.
                    rowNew.AcceptChanges()
                End While

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' 根据SQL语句获取数据，初始化表的内容
        ''' </summary>
        ''' <param name="SQL">查询获取的数据集</param>
        ''' <remarks></remarks>
        Public Sub SetValues(ByVal SQL As String)
            Dim rowNew As DataRow
            Dim nField As Integer
            Dim rs As Recordset = Nothing

            Try
                ' Unlike the Recordset overload, this overload creates its own recordset and
                ' releases it in Finally.
                rs = SboCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
                rs.DoQuery(SQL)

                If Me.Columns.Count = 0 Then GetRecordsetColumns(rs)
                While Not rs.EoF
                    rowNew = AddNewRow()
                    For nField = 0 To rs.Fields.Count - 1
                        rowNew(nField) = rs.Fields.Item(nField).Value
                    Next

                    'set tables keys or refresh []
                    If Me.TableType = BoUTBTableType.bott_Document Then
                        If Not PrimaryKeyRule Is Nothing Then
                            PrimaryKeyRule.RefreshCurrenCode(rowNew("DocEntry"))
                        End If
                    End If

                    rs.MoveNext()
                    rowNew.AcceptChanges()
                End While

                Me.Select()

            Catch ex As Exception
                Throw ex
            Finally
                If Not rs Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(rs) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(rs)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Hides DataTable.NewRow with a B1DataRow-typed result. The row from the base method is
        ''' converted on return, and that conversion only succeeds when the table produces B1DataRow
        ''' instances.
        ''' </summary>
        Public Function NewRow() As B1DataRow
            Dim dr As DataRow = MyBase.NewRow

            Return dr
        End Function

        ''' <summary>
        ''' 添加一个新行
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>因为主键DocEntry默认都是从1开始，所以新行DocEntry递增就可以了，无需通过正确的方式生成主键值【通过规则生成那个】。且实质性保存操作也不会保存主键值DocEnTRY，主键值是自动增加的</remarks>
        Public Function AddNewRow() As B1DataRow
            Dim rw As B1DataRow

            ' Key values are filled before Rows.Add. When DocEntry is the PrimaryKey it cannot be
            ' null, so the row must carry its DocEntry as it enters the table.
            rw = NewRow()
            Call setNewRowBaseValues(rw)

            rows.Add(rw)

            Return rw
        End Function

        ''' <summary>
        ''' 根据表达式查找行
        ''' </summary>
        ''' <param name="Filter">SQL表达式，库字段，非表字段</param>
        ''' <returns></returns>
        ''' <remarks>系统库字段</remarks>
        Public Overloads Function [Select](ByVal Filter As String) As B1DataRow()
            ' Filter uses DataTable expression syntax on column names, and the matching rows are
            ' returned as a B1DataRow array.
            Return TransToB1TableRows(MyBase.Select(Filter))
        End Function

        ''' <summary>
        ''' 设置主键值
        ''' </summary>
        ''' <param name="DataRow"></param>
        ''' <remarks>主键值为：第一主键与第二主键</remarks>
        Private Sub setNewRowBaseValues(ByVal DataRow As DataRow)
            ' Only document tables get an automatic key here. If the rule is missing it is created
            ' through setPrimaryKey, and DocEntry then takes the next value. For every other table
            ' type, Code and LineId are left for the caller to fill.
            With DataRow
                'set row doc entry
                If Me.TableType = BoUTBTableType.bott_Document Then
                    If Me._PrimaryKeyRule Is Nothing Then Me.setPrimaryKey()
                    .Item("DocEntry") = Me.NextPrimaryKeyValue
                End If
            End With
        End Sub

        ''' <summary>
        ''' 获取SAP服务器日期
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getServerDate() As System.DateTime
            Dim rs As SAPbobsCOM.Recordset = SboCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim MyDate As System.DateTime
            ' getdate() runs on the database server, so the result is the server's clock, not the
            ' client's.
            rs.DoQuery("Select getdate()")

            MyDate = rs.Fields.Item(0).Value
            If Runtime.InteropServices.Marshal.IsComObject(rs) Then Runtime.InteropServices.Marshal.ReleaseComObject(rs)

            Return MyDate
        End Function

        ''' <summary>
        ''' 获取SAP服务器时间
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getServerTime() As Integer
            Dim rs As SAPbobsCOM.Recordset = SboCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim MyDate As System.DateTime

            rs.DoQuery("Select getdate()")

            MyDate = rs.Fields.Item(0).Value
            If Runtime.InteropServices.Marshal.IsComObject(rs) Then Runtime.InteropServices.Marshal.ReleaseComObject(rs)

            ' Packs the server time as hours × 100 + minutes and drops the seconds. For 14:05 the
            ' result is 1405.
            Return MyDate.Hour * 100 + MyDate.Minute
        End Function

#End Region

#Region "私有方法"

        ''' <summary>
        ''' 数据行转换成Table行
        ''' </summary>
        ''' <param name="Rows">数据行；只支持ADO行</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function TransToB1TableRows(ByVal Rows() As DataRow) As B1DataRow()
            Dim DataRows() As B1DataRow

            ' A Nothing input returns Nothing. Each row is cast with CType to B1DataRow, so a row
            ' of any other type makes the cast throw.
            If Rows Is Nothing Then Return Nothing
            If Rows.Length = 0 Then
                ReDim DataRows(0)
            Else
                ReDim DataRows(Rows.Length - 1)
                Dim i As Integer = 0
                Dim drAdo As DataRow
                For Each drAdo In Rows
                    DataRows.SetValue(CType(drAdo, B1DataRow), i)
                    i = i + 1
                Next
            End If

            Return DataRows
        End Function

#End Region

#Region "KEY"

        ''' <summary>
        ''' 获取DataTable对应SAP对应的UDT表类型
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub getTableType() Implements IB1DataTable.getTableType
            Dim rs As SAPbobsCOM.Recordset
            ' OUTB lists user tables without their '@' prefix, so the prefix is stripped before
            ' the lookup. Single quotes are doubled so the name stays inside the string literal.
            Dim SQL As String = "SELECT *  FROM dbo.OUTB T0 WHERE TableName = '%0'"

            rs = SboCompany.GetBusinessObject(BoObjectTypes.BoRecordset)

            rs.DoQuery(SQL.Replace("%0", Me.TableName.Replace("@", "").Replace("'", "''")))
            ' When no OUTB row matches, _TableType keeps its previous value. Otherwise ObjectType
            ' is converted to BoUTBTableType.
            If rs.RecordCount > 0 Then
                _TableType = CInt(rs.Fields.Item("ObjectType").Value)
            End If
            If Runtime.InteropServices.Marshal.IsComObject(rs) Then Runtime.InteropServices.Marshal.ReleaseComObject(rs)

            'set primary key
            Me.setPrimaryKey()
        End Sub

        Public Sub setPrimaryKey()
            Dim ary() As DataColumn

            ' Without columns there is nothing to key, so the call does nothing. This is why the
            ' constructor loads columns before looking up the type.
            If Me.Columns.Count <= 0 Then
                Return
            End If

            ' The key per table type is: Document uses DocEntry; DocumentLines uses DocEntry plus
            ' LineId; MasterData and NoObject use Code; MasterDataLines uses Code plus LineId. Any
            ' other type leaves PrimaryKey as it was.
            Select Case Me.TableType
                Case BoUTBTableType.bott_Document
                    ReDim ary(0)
                    ary.SetValue(Me.Columns("DocEntry"), 0)
                    Me.PrimaryKey = ary
                    ' Only document tables get a code rule. The DocEntry column, which must be a
                    ' B1DataColumn, receives a new CodeRuleDocEntry, and that same object becomes
                    ' PrimaryKeyRule. Calling setPrimaryKey again therefore replaces the rule, and
                    ' its counter with it.
                    Dim col As B1DataColumn = ary(0)
                    col.CodeRule = New CodeRuleDocEntry(Me, "DocEntry")
                    Me._PrimaryKeyRule = col.CodeRule
                Case BoUTBTableType.bott_DocumentLines
                    ReDim ary(1)
                    ary.SetValue(Me.Columns("DocEntry"), 0)
                    ary.SetValue(Me.Columns("LineId"), 1)
                    Me.PrimaryKey = ary
                Case BoUTBTableType.bott_MasterData
                    ReDim ary(0)
                    ary.SetValue(Me.Columns("Code"), 0)
                    Me.PrimaryKey = ary
                Case BoUTBTableType.bott_MasterDataLines
                    ReDim ary(1)
                    ary.SetValue(Me.Columns("Code"), 0)
                    ary.SetValue(Me.Columns("LineId"), 1)
                    Me.PrimaryKey = ary
                Case BoUTBTableType.bott_NoObject
                    ReDim ary(0)
                    ary.SetValue(Me.Columns("Code"), 0)
                    Me.PrimaryKey = ary
            End Select
        End Sub

        ''' <summary>
        ''' 添加主键
        ''' </summary>
        ''' <param name="ColumnName"></param>
        ''' <remarks>这个设计容易引起业务上的主键不唯一，不仅仅是性能问题。
        ''' </remarks>
        Public Sub addPrimaryKey(ByVal ColumnName As String)
            If Me.Columns.Count <= 0 Then
                Return
            End If

            ' Sets PrimaryKey to this one column, replacing any key that setPrimaryKey built, such
            ' as DocEntry plus LineId. A column name that is not in the table leaves the key
            ' unchanged.
            If Me.Columns.Contains(ColumnName) Then
                'code below is warkaroud
                Dim ary(0) As DataColumn
                ary.SetValue(Me.Columns(ColumnName), 0)
                Me.PrimaryKey = ary
            End If
        End Sub


#End Region

#Region "B1"

        Public ReadOnly Property TableType() As BoUTBTableType Implements IB1DataTable.TableType
            Get
                Return _TableType
            End Get
        End Property

        ''' <summary>
        ''' Finds one row by key, with the number of keys fixed by TableType: one for document,
        ''' master data and no-object tables, and two (key plus LineId) for the line types; any
        ''' other count throws. Numeric keys go into the filter unquoted and Code values go inside
        ''' single quotes. Example: on a master data lines table, RowItem("A1", 2) filters on Code =
        ''' 'A1' And LineId = 2. It returns the first match, or Nothing when nothing matches or the
        ''' table type has no case here.
        ''' </summary>
        Public Function RowItem(ByVal ParamArray Key As Object()) As B1DataRow
            Dim code As String, linecode As String
            Dim rows() As B1DataRow
            Select Case Me.TableType
                Case BoUTBTableType.bott_Document
                    If Key.Length = 1 Then
                        code = Key(0)
                        rows = Me.Select("DocEntry = %0 ".Replace("%0", code))
                        If rows.Length = 0 Then
                            Return Nothing
                        Else
                            Return rows(0)
                        End If
                    Else
                        Throw New Exception("参数个数必须为1个。")
                    End If
                Case BoUTBTableType.bott_DocumentLines
                    If Key.Length = 2 Then
                        code = Key(0)
                        linecode = Key(1)
                        rows = Me.Select("DocEntry = %0 And LineId = %1 ".Replace("%0", code).Replace("%1", linecode))
                        If rows.Length = 0 Then
                            Return Nothing
                        Else
                            Return rows(0)
                        End If
                    Else
                        Throw New Exception("参数个数必须为2个。")
                    End If
                Case BoUTBTableType.bott_MasterData
                    If Key.Length = 1 Then
                        code = Key(0)
                        ' Single quotes in the code are doubled so they stay inside the filter's
                        ' string literal.
                        rows = Me.Select("Code = '%0' ".Replace("%0", code.Replace("'", "''")))
                        If rows.Length = 0 Then
                            Return Nothing
                        Else
                            Return rows(0)
                        End If
                    Else
                        Throw New Exception("参数个数必须为1个。")
                    End If
                Case BoUTBTableType.bott_MasterDataLines
                    If Key.Length = 2 Then
                        code = Key(0)
                        linecode = Key(1)
                        rows = Me.Select("Code = '%0' And LineId = %1 ".Replace("%0", code).Replace("%1", linecode))
                        If rows.Length = 0 Then
                            Return Nothing
                        Else
                            Return rows(0)
                        End If
                    Else
                        Throw New Exception("参数个数必须为2个。")
                    End If
                Case BoUTBTableType.bott_NoObject
                    If Key.Length = 1 Then
                        code = Key(0)
                        rows = Me.Select("Code = '%0' ".Replace("%0", code.Replace("'", "''")))
                        If rows.Length = 0 Then
                            Return Nothing
                        Else
                            Return rows(0)
                        End If
                    Else
                        Throw New Exception("参数个数必须为1个。")
                    End If

                Case Else
            End Select

        End Function

#End Region

#Region "调试支持"

        ''' <summary>
        ''' Appends each column name followed by the separator, then cuts off the final separator.
        ''' Example: columns Code and Name with "," give "Code,Name".
        ''' </summary>
        Public Function getColumnNames(Optional ByVal splitstring As String = ControlChars.Tab) As String
            Dim ColumnName As String = ""

            For Each oCol As DataColumn In Me.Columns
                ColumnName += oCol.ColumnName + splitstring

            Next

            ColumnName = ColumnName.Remove(ColumnName.Length - splitstring.Length, splitstring.Length)

            Return ColumnName
        End Function

        ''' <summary>
        ''' Builds one text line per row, with the values joined by the separator and each line
        ''' ending in a newline. The layout matches the header that getColumnNames produces.
        ''' </summary>
        Public Function getRowValues(Optional ByVal splitstring As String = ControlChars.Tab) As String
            Dim x As Integer
            Dim newline As String
            Dim rowvalues As String

            rowvalues = ""

            For Each Row As DataRow In Rows


                newline = ""
                For x = 0 To Columns.Count - 1
                    newline += Row(x) & splitstring
                Next
                ' Removes the separator that follows the last value on the line.
                newline = newline.Remove(newline.Length - splitstring.Length, splitstring.Length)

                rowvalues += newline + ControlChars.NewLine

            Next

            Return rowvalues
        End Function

#End Region

    End Class


End Namespace
