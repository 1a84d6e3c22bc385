Imports System.Collections.Generic
Imports System.Linq

Namespace B1Data

    ''' <summary>
    ''' One value and description pair from a field's valid-value list.
    ''' </summary>
    Public Class B1ValidValue

        Public Property Value As String
        Public Property Description As String

    End Class


    ''' <summary>
    ''' 有效值集合，一般应用在SAP udf
    ''' </summary>
    ''' <remarks></remarks>
    Public Class B1ValidValues

        ''' <summary>
        ''' Holds the valid values of a single column. The column gives access to the company
        ''' connection.
        ''' </summary>
        Public Sub New(ByVal Column As B1DataColumn)
            _Column = Column
        End Sub

        ''' <summary>
        ''' 加载有效值集合
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub LoadValues()
            ' Field 0 is read as the value and field 1 as the description. Entries are appended
            ' without clearing, so a second call duplicates the list.
            Dim rs As SAPbobsCOM.Recordset = _Column.Table.SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The table is named as CUFD keeps it (with its @) and the field without its U_.
            rs.DoQuery(sql_GetValues.Replace("[%0]", _Column.Table.TableName.Replace("'", "''")).Replace("[%1]", If(_Column.ColumnName.StartsWith("U_"), _Column.ColumnName.Substring(2), _Column.ColumnName).Replace("'", "''")))

            While rs.EoF = False
                Dim item As New B1ValidValue
                item.Value = rs.Fields.Item(0).Value
                item.Description = rs.Fields.Item(1).Value

                Me.Add(item)
                rs.MoveNext()
            End While
            If System.Runtime.InteropServices.Marshal.IsComObject(rs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)

        End Sub

#Region "IB1ValidValues Items"

        ''' <summary>
        ''' 获取有效值集合
        ''' </summary>
        ''' <param name="i">索引</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal i As Integer) As B1ValidValue
            Get
                ' An out-of-range index throws, as with List(Of T).
                Return _List(i)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property

        ''' <summary>
        ''' 添加一个有效值
        ''' </summary>
        ''' <param name="item">有效值对象</param>
        ''' <remarks></remarks>
        Public Sub Add(ByVal item As B1ValidValue)
            _List.Add(item)
        End Sub

        ''' <summary>
        ''' 添加一个有效值
        ''' </summary>
        ''' <param name="Value">有效值的值属性</param>
        ''' <param name="Decription">有效值的文本属性</param>
        ''' <remarks></remarks>
        Public Sub Add(ByVal Value As String, ByVal Decription As String)
            Dim iv As New B1ValidValue
            iv.Value = Value
            iv.Description = Decription
            Add(iv)
        End Sub

        ''' <summary>
        ''' 移除一个有效值
        ''' </summary>
        ''' <param name="i"></param>
        ''' <remarks></remarks>
        Public Sub Remove(ByVal i As Integer)
            _List.RemoveAt(i)
        End Sub
        ''' <summary>
        ''' 移除一个有效值
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Public Sub Remove(ByVal item As B1ValidValue)
            ' Removes by reference, since B1ValidValue does not override Equals. An equal-looking
            ' copy is not removed.
            _List.Remove(item)
        End Sub

#End Region

#Region "私有成员"
        ''' <summary>
        ''' 关联B1Datatable property,method,attribute namve
        ''' </summary>
        ''' <remarks></remarks>
        Private _List As New List(Of B1ValidValue)

        Private _Column As B1DataColumn ' B1UDF

        Private sql_GetValues As String _
                = "SELECT T0.FldValue, T0.Descr  FROM [dbo].[UFD1]  T0 INNER JOIN [dbo].[CUFD] T1 On T0.TableID = T1.TableID AND T0.FieldID = T1.FieldID WHERE T1.TableId = '[%0]' AND T1.AliasID = '[%1]'"
#End Region


    End Class
End Namespace
