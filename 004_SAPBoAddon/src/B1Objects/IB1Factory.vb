' Wraps Business One UI and DI objects in classes that implement the matching interfaces and
' forward each member straight to the wrapped object. FactoryB1Objects builds Recordset wrappers
' from the company connection it is given. Form.ItemsEx, Items.AddEx and Items.ItemEx wrap the
' objects they return, which lets callers reach the extra value helpers on Item that delegate to
' B1Assistant.Item. Recordset also turns its query result into a System.Data.DataTable built from
' the recordset XML. That table is cached until the next DoQuery.
Namespace B1Objects
    ''' <summary>
    ''' Every object this factory creates comes from the company connection passed to the
    ''' constructor, so that company should already be connected before CreateB1Objects is called.
    ''' </summary>
    Public Class FactoryB1Objects
        Private _SBOCompany As SAPbobsCOM.Company

        Public Sub New(ByVal SboCompany As SAPbobsCOM.Company)
            _SBOCompany = SboCompany
        End Sub

        ''' <summary>
        ''' Only ot_Recordset is handled, and any other type returns Nothing, so callers must check
        ''' the result. The value is typed as Object but is a B1Objects.Recordset, which implements
        ''' IRecordset.
        ''' </summary>
        Public Function CreateB1Objects(ByVal objType As EnumObjectTypes) As Object
            Dim retObject As Object = Nothing

            Select Case objType
                Case EnumObjectTypes.ot_Recordset
                    Dim rst As SAPbobsCOM.Recordset
                    rst = _SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    retObject = New B1Objects.Recordset(rst)
            End Select

            Return retObject
        End Function
    End Class

    ''' <summary>
    ''' The constructor is private, so a Form can only be made through NewForm, which hands it out
    ''' typed as IForm.
    ''' </summary>
    Friend Class Form
        Implements SAPbouiCOM.IForm
        ''' <summary>
        ''' No member caches anything. Each read and write goes to this client form at call time, so
        ''' the wrapper always reflects the form's current state.
        ''' </summary>
        Private _SapForm As SAPbouiCOM.Form

        Public Shared Function NewForm(ByVal SapForm As SAPbouiCOM.Form) As SAPbouiCOM.IForm
            Return New Form(SapForm)
        End Function

        Private Sub New(ByVal SapForm As SAPbouiCOM.Form)
            _SapForm = SapForm
        End Sub

        Public Property ActiveItem() As String Implements SAPbouiCOM.IForm.ActiveItem
            Get
                Return _SapForm.ActiveItem
            End Get
            Set(ByVal vNewValue As String)
                _SapForm.ActiveItem = vNewValue
            End Set
        End Property

        Public Property AutoManaged() As Boolean Implements SAPbouiCOM.IForm.AutoManaged
            Get
                Return _SapForm.AutoManaged
            End Get
            Set(ByVal vNewValue As Boolean)
                _SapForm.AutoManaged = vNewValue
            End Set
        End Property

        Public ReadOnly Property BorderStyle() As SAPbouiCOM.BoFormBorderStyle Implements SAPbouiCOM.IForm.BorderStyle
            Get
                Return _SapForm.BorderStyle
            End Get
        End Property

        Public ReadOnly Property BusinessObject() As SAPbouiCOM.BusinessObject Implements SAPbouiCOM.IForm.BusinessObject
            Get
                Return _SapForm.BusinessObject
            End Get
        End Property

        Public ReadOnly Property ChooseFromLists() As SAPbouiCOM.ChooseFromListCollection Implements SAPbouiCOM.IForm.ChooseFromLists
            Get
                Return _SapForm.ChooseFromLists
            End Get
        End Property

        Public Property ClientHeight() As Integer Implements SAPbouiCOM.IForm.ClientHeight
            Get
                Return _SapForm.ClientHeight
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.ClientHeight = vNewValue
            End Set
        End Property

        Public Property ClientWidth() As Integer Implements SAPbouiCOM.IForm.ClientWidth
            Get
                Return _SapForm.ClientWidth
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.ClientWidth = vNewValue
            End Set
        End Property

        Public Sub Close() Implements SAPbouiCOM.IForm.Close
            _SapForm.Close()
        End Sub

        Public ReadOnly Property DataBrowser() As SAPbouiCOM.DataBrowser Implements SAPbouiCOM.IForm.DataBrowser
            Get
                Return _SapForm.DataBrowser
            End Get
        End Property

        ''' <summary>
        ''' Returns the client's data source object as it is. Data read through it is not copied
        ''' into the wrapper.
        ''' </summary>
        Public ReadOnly Property DataSources() As SAPbouiCOM.DataSource Implements SAPbouiCOM.IForm.DataSources
            Get
                Return _SapForm.DataSources
            End Get
        End Property

        Public Property DefButton() As String Implements SAPbouiCOM.IForm.DefButton
            Get
                Return _SapForm.DefButton
            End Get
            Set(ByVal vNewValue As String)
                _SapForm.DefButton = vNewValue
            End Set
        End Property

        Public Sub EnableMenu(ByVal MenuUID As String, ByVal EnableFlag As Boolean) Implements SAPbouiCOM.IForm.EnableMenu
            _SapForm.EnableMenu(MenuUID, EnableFlag)
        End Sub

        Public Sub Freeze(ByVal newVal As Boolean) Implements SAPbouiCOM.IForm.Freeze
            _SapForm.Freeze(newVal)
        End Sub

        Public Function GetAsXML() As String Implements SAPbouiCOM.IForm.GetAsXML
            Return _SapForm.GetAsXML
        End Function

        Public Property Height() As Integer Implements SAPbouiCOM.IForm.Height
            Get
                Return _SapForm.Height
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.Height = vNewValue
            End Set
        End Property

        Public ReadOnly Property IsSystem() As Boolean Implements SAPbouiCOM.IForm.IsSystem
            Get
                Return _SapForm.IsSystem
            End Get
        End Property

        Public Property Left() As Integer Implements SAPbouiCOM.IForm.Left
            Get
                Return _SapForm.Left
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.Left = vNewValue
            End Set
        End Property

        Public ReadOnly Property Menu() As SAPbouiCOM.Menus Implements SAPbouiCOM.IForm.Menu
            Get
                Return _SapForm.Menu
            End Get
        End Property

        Public ReadOnly Property Modal() As Boolean Implements SAPbouiCOM.IForm.Modal
            Get
                Return _SapForm.Modal
            End Get
        End Property

        Public Property Mode() As SAPbouiCOM.BoFormMode Implements SAPbouiCOM.IForm.Mode
            Get
                Return _SapForm.Mode
            End Get
            Set(ByVal vNewValue As SAPbouiCOM.BoFormMode)
                _SapForm.Mode = vNewValue
            End Set
        End Property

        Public Property PaneLevel() As Integer Implements SAPbouiCOM.IForm.PaneLevel
            Get
                Return _SapForm.PaneLevel
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.PaneLevel = vNewValue
            End Set
        End Property

        Public Sub Refresh() Implements SAPbouiCOM.IForm.Refresh
            _SapForm.Refresh()
        End Sub

        Public Sub ResetMenuStatus() Implements SAPbouiCOM.IForm.ResetMenuStatus
            _SapForm.ResetMenuStatus()
        End Sub

        Public Sub Resize(ByVal lWidth As Integer, ByVal lHeight As Integer) Implements SAPbouiCOM.IForm.Resize
            _SapForm.Resize(lWidth, lHeight)
        End Sub

        Public Sub [Select]() Implements SAPbouiCOM.IForm.Select
            _SapForm.Select()
        End Sub

        Public ReadOnly Property Selected() As Boolean Implements SAPbouiCOM.IForm.Selected
            Get
                Return _SapForm.Selected
            End Get
        End Property

        Public ReadOnly Property Settings() As SAPbouiCOM.FormSettings Implements SAPbouiCOM.IForm.Settings
            Get
                Return _SapForm.Settings
            End Get
        End Property

        Public Property State() As SAPbouiCOM.BoFormStateEnum Implements SAPbouiCOM.IForm.State
            Get
                Return _SapForm.State
            End Get
            Set(ByVal vNewValue As SAPbouiCOM.BoFormStateEnum)
                _SapForm.State = vNewValue
            End Set
        End Property

        Public Property SupportedModes() As Integer Implements SAPbouiCOM.IForm.SupportedModes
            Get
                Return _SapForm.SupportedModes
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.SupportedModes = vNewValue
            End Set
        End Property

        Public Property Title() As String Implements SAPbouiCOM.IForm.Title
            Get
                Return _SapForm.Title
            End Get
            Set(ByVal vNewValue As String)
                _SapForm.Title = vNewValue
            End Set
        End Property

        Public Property Top() As Integer Implements SAPbouiCOM.IForm.Top
            Get
                Return _SapForm.Top
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.Top = vNewValue
            End Set
        End Property

        Public ReadOnly Property Type() As Integer Implements SAPbouiCOM.IForm.Type
            Get
                Return _SapForm.Type
            End Get
        End Property

        Public ReadOnly Property TypeCount() As Integer Implements SAPbouiCOM.IForm.TypeCount
            Get
                Return _SapForm.TypeCount
            End Get
        End Property

        Public ReadOnly Property TypeEx() As String Implements SAPbouiCOM.IForm.TypeEx
            Get
                Return _SapForm.TypeEx
            End Get
        End Property

        Public ReadOnly Property UDFFormUID() As String Implements SAPbouiCOM.IForm.UDFFormUID
            Get
                Return _SapForm.UDFFormUID
            End Get
        End Property

        Public Property ReportType() As String Implements SAPbouiCOM.IForm.ReportType
            Get
                Return _SapForm.ReportType
            End Get
            Set(ByVal vNewValue As String)
                _SapForm.ReportType = vNewValue
            End Set
        End Property

        Public ReadOnly Property UniqueID() As String Implements SAPbouiCOM.IForm.UniqueID
            Get
                Return _SapForm.UniqueID
            End Get
        End Property

        Public Sub Update() Implements SAPbouiCOM.IForm.Update
            _SapForm.Update()
        End Sub

        Public Property Visible() As Boolean Implements SAPbouiCOM.IForm.Visible
            Get
                Return _SapForm.Visible
            End Get
            Set(ByVal vNewValue As Boolean)
                _SapForm.Visible = vNewValue
            End Set
        End Property

        Public Property Width() As Integer Implements SAPbouiCOM.IForm.Width
            Get
                Return _SapForm.Width
            End Get
            Set(ByVal vNewValue As Integer)
                _SapForm.Width = vNewValue
            End Set
        End Property

        Public ReadOnly Property Items() As SAPbouiCOM.Items Implements SAPbouiCOM.IForm.Items
            Get
                Return _SapForm.Items
            End Get
        End Property

        ''' <summary>
        ''' This member is not part of IForm, so it is only reachable when the object is typed as
        ''' Form. Each read builds a new Items wrapper around the current item collection.
        ''' </summary>
        Public ReadOnly Property ItemsEx() As SAPbouiCOM.IItems
            Get
                Return New SAPBoAddon.B1Objects.Items(_SapForm.Items)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Same pattern as Form. NewItem is the only way to create an Item, and it returns the object
    ''' as IItem; the helper methods at the end are reachable only after a cast back to Item.
    ''' </summary>
    Friend Class Item
        Implements SAPbouiCOM.IItem
        Private _SapItem As SAPbouiCOM.Item

        Public Shared Function NewItem(ByVal sapItem As SAPbouiCOM.Item) As SAPbouiCOM.IItem
            Return New Item(sapItem)
        End Function

        Private Sub New(ByVal SapItem As SAPbouiCOM.Item)
            _SapItem = SapItem
        End Sub

        Public Property AffectsFormMode() As Boolean Implements SAPbouiCOM.IItem.AffectsFormMode
            Get
                Return _SapItem.AffectsFormMode
            End Get
            Set(ByVal value As Boolean)
                _SapItem.AffectsFormMode = value
            End Set
        End Property

        Public Property BackColor() As Integer Implements SAPbouiCOM.IItem.BackColor
            Get
                Return _SapItem.BackColor
            End Get
            Set(ByVal value As Integer)
                _SapItem.BackColor = value
            End Set
        End Property

        ''' <summary>
        ''' When called with no argument, ct_Regular is passed on, so Click() performs a plain
        ''' single click on the item.
        ''' </summary>
        Public Sub Click(Optional ByVal ClickType As SAPbouiCOM.BoCellClickType = SAPbouiCOM.BoCellClickType.ct_Regular) Implements SAPbouiCOM.IItem.Click
            _SapItem.Click(ClickType)
        End Sub

        Public Property Description() As String Implements SAPbouiCOM.IItem.Description
            Get
                Return _SapItem.Description
            End Get
            Set(ByVal value As String)
                _SapItem.Description = value
            End Set
        End Property

        Public Property DisplayDesc() As Boolean Implements SAPbouiCOM.IItem.DisplayDesc
            Get
                Return _SapItem.DisplayDesc
            End Get
            Set(ByVal value As Boolean)
                _SapItem.DisplayDesc = value
            End Set
        End Property

        Public Property Enabled() As Boolean Implements SAPbouiCOM.IItem.Enabled
            Get
                Return _SapItem.Enabled
            End Get
            Set(ByVal value As Boolean)
                _SapItem.Enabled = value
            End Set
        End Property

        Public Property FontSize() As Integer Implements SAPbouiCOM.IItem.FontSize
            Get
                Return _SapItem.FontSize
            End Get
            Set(ByVal value As Integer)
                _SapItem.FontSize = value
            End Set
        End Property

        Public Property ForeColor() As Integer Implements SAPbouiCOM.IItem.ForeColor
            Get
                Return _SapItem.ForeColor
            End Get
            Set(ByVal value As Integer)
                _SapItem.ForeColor = value
            End Set
        End Property

        Public Property FromPane() As Integer Implements SAPbouiCOM.IItem.FromPane
            Get
                Return _SapItem.FromPane
            End Get
            Set(ByVal value As Integer)
                _SapItem.FromPane = value
            End Set
        End Property

        Public Function GetAutoManagedAttribute(ByVal AttrType As SAPbouiCOM.BoAutoManagedAttr, ByVal Mode As SAPbouiCOM.BoAutoFormMode) As SAPbouiCOM.BoModeVisualBehavior Implements SAPbouiCOM.IItem.GetAutoManagedAttribute
            Return _SapItem.GetAutoManagedAttribute(AttrType, Mode)
        End Function

        Public Property Height() As Integer Implements SAPbouiCOM.IItem.Height
            Get
                Return _SapItem.Height
            End Get
            Set(ByVal value As Integer)
                _SapItem.Height = value
            End Set
        End Property

        Public Property Left() As Integer Implements SAPbouiCOM.IItem.Left
            Get
                Return _SapItem.Left
            End Get
            Set(ByVal value As Integer)
                _SapItem.Left = value
            End Set
        End Property

        Public Property LinkTo() As String Implements SAPbouiCOM.IItem.LinkTo
            Get
                Return _SapItem.LinkTo
            End Get
            Set(ByVal value As String)
                _SapItem.LinkTo = value
            End Set
        End Property

        Public Sub Refresh() Implements SAPbouiCOM.IItem.Refresh
            _SapItem.Refresh()
        End Sub

        Public Property RightJustified() As Boolean Implements SAPbouiCOM.IItem.RightJustified
            Get
                Return _SapItem.RightJustified
            End Get
            Set(ByVal value As Boolean)
                _SapItem.RightJustified = value
            End Set
        End Property

        Public Sub SetAutoManagedAttribute(ByVal AttrType As SAPbouiCOM.BoAutoManagedAttr, ByVal ModeMask As Integer, ByVal Behavior As SAPbouiCOM.BoModeVisualBehavior) Implements SAPbouiCOM.IItem.SetAutoManagedAttribute
            _SapItem.SetAutoManagedAttribute(AttrType, ModeMask, Behavior)
        End Sub

        ''' <summary>
        ''' Returns the type-specific control (an EditText, Matrix and so on) as Object, and the
        ''' caller casts it to the type it expects.
        ''' </summary>
        Public ReadOnly Property Specific() As Object Implements SAPbouiCOM.IItem.Specific
            Get
                Return _SapItem.Specific
            End Get
        End Property

        Public Property TextStyle() As Integer Implements SAPbouiCOM.IItem.TextStyle
            Get
                Return _SapItem.TextStyle
            End Get
            Set(ByVal value As Integer)
                _SapItem.TextStyle = value
            End Set
        End Property

        Public Property Top() As Integer Implements SAPbouiCOM.IItem.Top
            Get
                Return _SapItem.Top
            End Get
            Set(ByVal value As Integer)
                _SapItem.Top = value
            End Set
        End Property

        Public Property ToPane() As Integer Implements SAPbouiCOM.IItem.ToPane
            Get
                Return _SapItem.ToPane
            End Get
            Set(ByVal value As Integer)
                _SapItem.ToPane = value
            End Set
        End Property

        Public ReadOnly Property Type() As SAPbouiCOM.BoFormItemTypes Implements SAPbouiCOM.IItem.Type
            Get
                Return _SapItem.Type
            End Get
        End Property

        Public ReadOnly Property UniqueID() As String Implements SAPbouiCOM.IItem.UniqueID
            Get
                Return _SapItem.UniqueID
            End Get
        End Property

        Public Sub Update() Implements SAPbouiCOM.IItem.Update
            _SapItem.Update()
        End Sub

        Public Property Visible() As Boolean Implements SAPbouiCOM.IItem.Visible
            Get
                Return _SapItem.Visible
            End Get
            Set(ByVal value As Boolean)
                _SapItem.Visible = value
            End Set
        End Property

        Public Property Width() As Integer Implements SAPbouiCOM.IItem.Width
            Get
                Return _SapItem.Width
            End Get
            Set(ByVal value As Integer)
                _SapItem.Width = value
            End Set
        End Property

        ''' <summary>
        ''' These helpers are not part of IItem. They hand the wrapped item to B1Assistant.Item,
        ''' which decides how the value is read or written for each kind of item.
        ''' </summary>
        Public Function GetValue() As Object
            Return B1Assistant.Item.GetValue(_SapItem)
        End Function

        Public Sub SetValue(ByVal Value As Object)
            ' psk_ByValue is always passed, so for selection controls the value is matched against
            ' option values rather than descriptions.
            Call B1Assistant.Item.SetValue(_SapItem, Value, SAPbouiCOM.BoSearchKey.psk_ByValue)
        End Sub

        Public Sub AddValue(ByVal Value As Object)
            Call B1Assistant.Item.AddValue(_SapItem, Value)
        End Sub

        Public Sub SetEnabled(ByVal Value As Boolean)
            Call B1Assistant.Item.SetEnabled(_SapItem, Value)
        End Sub

        Public Sub SetVisable(ByVal Value As Boolean)
            Call B1Assistant.Item.SetVisible(_SapItem, Value)
        End Sub
    End Class

    ''' <summary>
    ''' The collection wrapper offers two variants of its methods. The interface members return raw
    ''' client items, and the Ex variants wrap them.
    ''' </summary>
    Friend Class Items
        Implements SAPbouiCOM.IItems
        Private _SapItems As SAPbouiCOM.Items

        Public Sub New(ByVal SapItems As SAPbouiCOM.Items)
            _SapItems = SapItems
        End Sub

        ''' <summary>
        ''' Creates the item on the form and returns the client object unwrapped. AddEx creates an
        ''' item the same way but returns the wrapper.
        ''' </summary>
        Public Function Add(ByVal UID As String, ByVal Type As SAPbouiCOM.BoFormItemTypes) As SAPbouiCOM.Item Implements SAPbouiCOM.IItems.Add
            Return _SapItems.Add(UID, Type)
        End Function

        Public Function AddEx(ByVal UID As String, ByVal Type As SAPbouiCOM.BoFormItemTypes) As SAPBoAddon.B1Objects.Item
            ' NewItem returns IItem, so the result is cast back to the concrete Item. The cast
            ' cannot fail, because NewItem always constructs an Item.
            Return CType(SAPBoAddon.B1Objects.Item.NewItem(_SapItems.Add(UID, Type)), SAPBoAddon.B1Objects.Item)
        End Function

        Public ReadOnly Property Count() As Integer Implements SAPbouiCOM.IItems.Count
            Get
                Return _SapItems.Count
            End Get
        End Property

        ''' <summary>
        ''' Index is passed to the client collection unchanged, so it can be an item UID string or a
        ''' numeric position.
        ''' </summary>
        Public Function Item(ByVal Index As Object) As SAPbouiCOM.Item Implements SAPbouiCOM.IItems.Item
            Return _SapItems.Item(Index)
        End Function

        Public Function ItemEx(ByVal Index As Object) As SAPbouiCOM.IItem
            Return SAPBoAddon.B1Objects.Item.NewItem(_SapItems.Item(Index))
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an enumerator over the wrapped items, so walking them goes
        ''' through Count and Item(index).
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements SAPbouiCOM.IItems.GetEnumerator, System.Collections.IEnumerable.GetEnumerator
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The wrapper class for sap's recordset 
    ''' </summary>
    ''' <remarks>Business one framework </remarks>
    Friend Class Recordset
        Implements SAPBoAddon.IRecordset

        ''' <summary>
        ''' Holds the table built by toDataTable. Nothing means it has not been built since the last
        ''' query.
        ''' </summary>
        Private _DataTable As Data.DataTable

        Private sapRecordSet As SAPbobsCOM.Recordset

        Sub New(ByVal b1Recordset As SAPbobsCOM.Recordset)
            sapRecordSet = b1Recordset
        End Sub

        Public ReadOnly Property BoF() As Boolean Implements SAPBoAddon.IRecordset.BoF
            Get
                Return sapRecordSet.BoF
            End Get
        End Property

        Public ReadOnly Property Command() As SAPbobsCOM.Command Implements SAPBoAddon.IRecordset.Command
            Get
                Return sapRecordSet.Command
            End Get
        End Property

        Public Sub DoQuery(ByVal QueryStr As String) Implements SAPBoAddon.IRecordset.DoQuery
            sapRecordSet.DoQuery(QueryStr)
            ' Clearing the cache after each query makes the next DataTable read rebuild the table
            ' from the new result instead of returning rows from an earlier query. The Move
            ' methods leave the cache alone.
            _DataTable = Nothing
        End Sub

        Public ReadOnly Property EoF() As Boolean Implements SAPBoAddon.IRecordset.EoF
            Get
                Return sapRecordSet.EoF
            End Get
        End Property

        Public ReadOnly Property Fields() As SAPbobsCOM.Fields Implements SAPBoAddon.IRecordset.Fields
            Get
                Return sapRecordSet.Fields
            End Get
        End Property

        Public Function GetAsXML() As String Implements SAPBoAddon.IRecordset.GetAsXML
            Return sapRecordSet.GetAsXML
        End Function

        Public Sub MoveFirst() Implements SAPBoAddon.IRecordset.MoveFirst
            sapRecordSet.MoveFirst()
        End Sub

        Public Sub MoveLast() Implements SAPBoAddon.IRecordset.MoveLast
            sapRecordSet.MoveLast()
        End Sub

        Public Sub MoveNext() Implements SAPBoAddon.IRecordset.MoveNext
            sapRecordSet.MoveNext()
        End Sub

        Public Sub MovePrevious() Implements SAPBoAddon.IRecordset.MovePrevious
            sapRecordSet.MovePrevious()
        End Sub

        Public ReadOnly Property RecordCount() As Integer Implements SAPBoAddon.IRecordset.RecordCount
            Get
                Return sapRecordSet.RecordCount
            End Get
        End Property

        Public Sub SaveToFile(ByVal FileName As String) Implements SAPBoAddon.IRecordset.SaveToFile
            sapRecordSet.SaveToFile(FileName)
        End Sub

        Public Sub SaveXML(ByRef FileName As String) Implements SAPBoAddon.IRecordset.SaveXML
            sapRecordSet.SaveXML(FileName)
        End Sub

        ''' <summary>
        ''' Convert sapa recordset to system data table. (It is compject type)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function toDataTable() As System.Data.DataTable

            Try
                Dim recxmlDoc As Xml.XmlDocument
                Dim dt As New DataTable
                Dim dc As DataColumn
                Dim r As DataRow
                Dim f As SAPbobsCOM.Field

                ' Creates one column per recordset field, in field order, with the field name as
                ' column name. Two fields with the same name make DataTable.Columns.Add throw, and
                ' that error is wrapped by the Catch below.
                For i As Integer = 0 To sapRecordSet.Fields.Count - 1
                    f = sapRecordSet.Fields.Item(i)
                    dc = New DataColumn
                    dc.ColumnName = f.Name
                    ' GetFieldDotNetTypeSign only returns names of core system types, so
                    ' Type.GetType always resolves them.
                    dc.DataType = System.Type.GetType(GetFieldDotNetTypeSign(f))
                    dt.Columns.Add(dc)
                Next

                ' An empty recordset gives a table that has every column but no rows.
                If sapRecordSet.RecordCount > 0 Then
                    recxmlDoc = New Xml.XmlDocument
                    Dim recsNodes As Xml.XmlNodeList
                    Dim recNode As Xml.XmlElement
                    recxmlDoc.LoadXml(sapRecordSet.GetAsXML)
                    ' Each "row" element is one record. Its child nodes are matched to the columns
                    ' by position, not by name, so the XML child order must follow the field order
                    ' used above.
                    recsNodes = recxmlDoc.GetElementsByTagName("row")

                    'fill datarows
                    For i As Integer = 0 To recsNodes.Count - 1
                        r = dt.NewRow
                        recNode = recsNodes.Item(i)
                        For colidx As Integer = 0 To recNode.ChildNodes.Count - 1
                            'none data type fix for date 
                            If dt.Columns(colidx).DataType.FullName = "System.DateTime" Then
                                ' An empty date becomes DBNull. Any other text must match
                                ' "yyyyMMdd" exactly; anything else throws a FormatException,
                                ' which the Catch wraps.
                                If recNode.ChildNodes(colidx).InnerText = "" Then
                                    r(colidx) = System.DBNull.Value
                                Else
                                    r(colidx) = Date.ParseExact(recNode.ChildNodes(colidx).InnerText, "yyyyMMdd", Nothing)
                                End If
                            ElseIf recNode.ChildNodes(colidx).InnerText = "" AndAlso dt.Columns(colidx).DataType IsNot GetType(String) Then
                                r(colidx) = System.DBNull.Value
                            ElseIf dt.Columns(colidx).DataType Is GetType(System.Decimal) Then
                                ' Decimal text uses a point separator, so it is parsed invariantly.
                                r(colidx) = System.Decimal.Parse(recNode.ChildNodes(colidx).InnerText, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
                            Else
                                ' Text is assigned as it is, and the DataRow converts it to the
                                ' column type. For example "42" in an Int32 column is stored as
                                ' 42, while text that cannot convert throws and is wrapped below.
                                r(colidx) = recNode.ChildNodes(colidx).InnerText
                            End If
                        Next
                        dt.Rows.Add(r)
                    Next
                End If
                recxmlDoc = Nothing

                Return dt
            Catch ex As Exception
                ' Any failure while building the table is rethrown with the original message
                ' appended. The original exception is not attached as the inner exception.
                Throw New Exception("Create system.data.table faild!" & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Maps a field to a .NET type name. Alpha, Memo and any other field type give String. Date
        ''' gives DateTime, except the st_Time subtype, which gives Int32, and other subtypes, which
        ''' give String. Float gives Decimal and Numeric gives Int32. If reading Type or SubType
        ''' throws, the result falls back to String.
        ''' </summary>
        Private Function GetFieldDotNetTypeSign(ByVal rsField As SAPbobsCOM.Field) As String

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

                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        Select Case rsField.SubType

                            Case SAPbobsCOM.BoFldSubTypes.st_None

                                Return "System.DateTime"

                            Case SAPbobsCOM.BoFldSubTypes.st_Time

                                ' Time subtypes become Int32 columns, so toDataTable does not
                                ' parse them as dates. Their text goes through the plain
                                ' assignment path and is converted to an integer there.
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

                                ' Every Float subtype maps to Decimal, including ones not listed
                                ' above, which is why toDataTable parses them with the invariant
                                ' culture.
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
            Catch

                Return "System.String"

            End Try
        End Function

        ''' <summary>
        ''' The table is built on first read, and the same table object is returned on every later
        ''' read until DoQuery clears it. Changes a caller makes to the table remain in the cache.
        ''' </summary>
        Public ReadOnly Property DataTable() As Data.DataTable Implements SAPBoAddon.IRecordset.DataTable
            Get
                If _DataTable Is Nothing Then
                    _DataTable = toDataTable()
                End If
                Return _DataTable
            End Get
        End Property

        Public Function CreateDataTableReader() As Data.DataTableReader Implements SAPBoAddon.IRecordset.CreateDataTableReader
            ' Reads through the DataTable property, so creating a reader builds the table first if
            ' it is not cached.
            Return DataTable.CreateDataReader
        End Function

        Public Function GetFixedSchema() As String Implements SAPBoAddon.IRecordset.GetFixedSchema
            Return sapRecordSet.GetFixedSchema
        End Function

        Public Function GetFixedXML(ByVal xmlMode As SAPbobsCOM.RecordsetXMLModeEnum) As String Implements SAPBoAddon.IRecordset.GetFixedXML

            Return sapRecordSet.GetFixedXML(xmlMode)
        End Function

    End Class


End Namespace
