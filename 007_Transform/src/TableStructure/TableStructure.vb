' Loads a description of database tables, their fields and each field's allowed values from XML
' into an object tree, and writes the same tree back out. TableStructure owns an SBOTables
' collection. Each SBOTable owns an SBOFields collection, and each SBOField owns an SBOValidValues
' collection, all held in VB Collection objects keyed by name or value. Load reads Table elements,
' then their child elements as fields and the fields' children as valid values, adding each level
' to its parent only after that level's children are built. Save and InsertTableStructure walk the
' tree in the same order and emit Table/Field/ValidValue elements with the attributes the loader
' reads, so enum properties round-trip by member name.
Imports System.Xml
Namespace TableStructure
''' <summary>
''' Holds the loaded tables plus the outcome of the last load or save: LastErrorCode is 0 after
''' success and -1 after a failed load.
''' </summary>
Public Class TableStructure
#Region "Private Members"
    ''' <summary>
    ''' Load sets this from the loaded XmlDocument's node name, and neither save path writes it.
    ''' </summary>
    Private _StrutName As String
    Private _tables As SBOTables
    ''' <summary>
    ''' _ErrCode and _ErrMsg are set only by the load and save paths: 0 and "OK" on success, or -1
    ''' and a message prefixed with table and field on a failed load.
    ''' </summary>
    Private _ErrCode As Integer
    Private _ErrMsg As String
#End Region

#Region "Public Members"
    Public ReadOnly Property LastErrorCode() As Integer
        Get
            Return _ErrCode
        End Get
    End Property
    Public ReadOnly Property LastErrorMessage() As String
        Get
            Return _ErrMsg
        End Get
    End Property
    Public Property StructureName() As String
        Get
            Return _StrutName
        End Get
        Set(ByVal value As String)
            _StrutName = value
        End Set
    End Property
    Public Property Tables() As SBOTables
        Get
            Return _tables
        End Get
        Set(ByVal Value As SBOTables)
            _tables = Value
        End Set
    End Property

#End Region

#Region "Contructor"
    ''' <summary>
    ''' The table collection exists from construction and Load adds into it. Loading a second file
    ''' into the same instance therefore merges tables, and a repeated table name fails as a
    ''' duplicate key.
    ''' </summary>
    Public Sub New()
        _tables = New SBOTables
    End Sub
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Precondition: the path must name an existing file. A parse failure is reported through
    ''' CreateStruture's return code and rethrown here with the same text as LastErrorMessage.
    ''' Tables added before the failing one stay in Tables.
    ''' </summary>
    Public Sub Load(ByVal xmlPath As String)
        If IO.File.Exists(xmlPath) Then
            If Me.CreateStruture(xmlPath) <> 0 Then
                Throw New Exception(_ErrMsg)
            End If
        Else
            Throw New Exception("File not found: " & xmlPath)
        End If
    End Sub
    ''' <summary>
    ''' Writes a complete standalone document and replaces any existing file at the path. Errors
    ''' surface as exceptions, not through LastErrorCode.
    ''' </summary>
    Public Sub Save(ByVal xmlPath As String)
        Me.SaveToXML(xmlPath)
    End Sub
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Returns 0 or -1 instead of throwing. Every exception raised during the parse is caught and
    ''' recorded in _ErrCode and _ErrMsg, such as a missing attribute, an unknown enum name or a
    ''' duplicate key.
    ''' </summary>
    Private Function CreateStruture(ByVal xmlPath As String) As Integer
        Dim tmpXmlDoc As New XmlDocument
        Dim tmpNode As XmlNode
        Dim NodeList As XmlNodeList
        Dim ColumnList As XmlNodeList
        Dim MemberList As XmlNodeList
        Dim tmpColumnNode As XmlNode
        Dim tmpMemeberNode As XmlNode
        Dim tmpField As SBOField = Nothing
        Dim tbl As SBOTable = Nothing
        Dim v As SBOValidValue
        Try
            tmpXmlDoc.Load(xmlPath)
            _StrutName = tmpXmlDoc.Name
            ' GetElementsByTagName matches Table elements at any depth, in document order, so it
            ' does not matter what encloses them.
            NodeList = tmpXmlDoc.GetElementsByTagName("Table")
            For Each tmpNode In NodeList

                If tmpNode.Name <> "#comment" Then

                    tbl = New SBOTable
                    ' When an attribute is missing, Attributes(...) returns Nothing and .Value
                    ' throws, which the Catch turns into an error result. Name, Description, Type
                    ' and State are therefore all required on a Table.
                    tbl.Name = tmpNode.Attributes("Name").Value
                    tbl.Description = tmpNode.Attributes("Description").Value
                    ' Enum.Parse takes a member name, as the save path writes it, or the member's
                    ' numeric text. A name that is not a member throws, and the match is
                    ' case-sensitive.
                    tbl.Type = CInt([Enum].Parse(GetType(SBOTableType), tmpNode.Attributes("Type").Value))
                    tbl.State = CInt([Enum].Parse(GetType(SBOTableState), tmpNode.Attributes("State").Value))
                    If tmpNode.HasChildNodes Then
                        ' Every non-comment child of a Table is treated as a field, whatever its
                        ' element name. XmlDocument.Load drops insignificant whitespace by
                        ' default, so indented files add no extra child nodes.
                        ColumnList = tmpNode.ChildNodes
                        For Each tmpColumnNode In ColumnList
                            If tmpColumnNode.Name <> "#comment" Then


                                tmpField = New SBOField
                                ' TableName is taken from the enclosing Table element. It feeds
                                ' the error prefix in the Catch and is not written by the save
                                ' paths.
                                tmpField.TableName = tmpColumnNode.ParentNode.Attributes("Name").Value
                                tmpField.Name = tmpColumnNode.Attributes("Name").Value
                                tmpField.Description = tmpColumnNode.Attributes("Description").Value
                                tmpField.DataType = CInt([Enum].Parse(GetType(SBOFieldDataType), tmpColumnNode.Attributes("DataType").Value))
                                tmpField.SubType = CInt([Enum].Parse(GetType(SBOFieldSubType), tmpColumnNode.Attributes("SubType").Value))
                                ' The attribute text goes through CInt, so a non-numeric EditSize
                                ' throws and fails the whole load.
                                tmpField.EditSize = CInt(tmpColumnNode.Attributes("EditSize").Value)
                                ' DefValue and LinkTable are required attributes too, even when
                                ' empty; the save paths always write them.
                                tmpField.DefaultValue = tmpColumnNode.Attributes("DefValue").Value
                                tmpField.LinkTable = tmpColumnNode.Attributes("LinkTable").Value
                                If tmpColumnNode.HasChildNodes Then
                                    MemberList = tmpColumnNode.ChildNodes
                                    For Each tmpMemeberNode In MemberList
                                        If tmpMemeberNode.Name <> "#comment" Then

                                            v = New SBOValidValue
                                            v.Value = tmpMemeberNode.Attributes("Value").Value
                                            v.Description = tmpMemeberNode.Attributes("Description").Value
                                            ' Valid values are keyed by their Value text, and
                                            ' Collection keys compare without regard to case. A
                                            ' second "Y" or "y" in the same field therefore throws
                                            ' a duplicate-key error, which the Catch below
                                            ' records.
                                            If tmpField.ValidValues.Add(v) = "-1" Then
                                                Throw New Exception("Table:" & tbl.Name & ". field:" & tmpField.Name & ". ValidValue:" & v.Value & " --Error:" & tbl.Fields.LastError)
                                            End If
                                        End If
                                    Next
                                End If
                                ' A field is added only after all its valid values are built. A
                                ' duplicate field Name, ignoring case, makes SBOFields.Add return
                                ' "-1", and that result becomes an exception here.
                                If tbl.Fields.Add(tmpField) = "-1" Then
                                    Throw New Exception("Table:" & tbl.Name & ". field:" & tmpField.Name & " --Error:" & tbl.Fields.LastError)
                                End If
                            End If
                        Next
                    End If
                    ' The table joins _tables only after all its fields succeed, so a failing
                    ' table is never half-added. Tables that came before it remain.
                    If _tables.Add(tbl) = "-1" Then Throw New Exception("Table:" & tbl.Name & "   Error")
                End If
            Next
            _ErrCode = 0
            _ErrMsg = "OK"
            Return _ErrCode
        Catch ex As Exception
            _ErrCode = -1
            ' tmpField holds whichever field was built most recently, so the prefix names that
            ' field and its TableName. Before any field is built, the message is the bare
            ' exception text.
            If tmpField Is Nothing Then
                _ErrMsg = "Error:" & ex.Message
            Else
                _ErrMsg = "Table:" & tmpField.TableName & ".Field:" & tmpField.Name & ".Error:" & ex.Message
            End If
            Return _ErrCode
        Finally
            tmpXmlDoc = Nothing
            tmpNode = Nothing
            tmpColumnNode = Nothing
            tmpMemeberNode = Nothing
            NodeList = Nothing
            ColumnList = Nothing
            MemberList = Nothing
            tbl = Nothing
            tmpField = Nothing
            v = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes a TableStructure element into a writer the caller has already opened and positioned,
    ''' so the tables can be embedded in a larger document. The caller still ends the document and
    ''' closes the writer. Only the local copy is set to Nothing, so the caller's ByRef reference is
    ''' left intact.
    ''' </summary>
    Public Sub InsertTableStructure(ByRef xmlFile As XmlTextWriter)
        Try
            Dim xml As XmlTextWriter = xmlFile
            xml.WriteStartElement("TableStructure")
            For Each tbl As SBOTable In _tables.TablesCollection
                xml.WriteStartElement("Table")
                ' ToString on a Nothing Name or Description throws, so every table, field and
                ' valid value needs these set before saving. Enum properties are written through
                ' ToString as member names, which the loader's Enum.Parse reads back.
                xml.WriteAttributeString("Name", Nothing, tbl.Name.ToString)
                xml.WriteAttributeString("Description", Nothing, tbl.Description.ToString)
                xml.WriteAttributeString("Type", Nothing, tbl.Type.ToString)
                xml.WriteAttributeString("State", Nothing, tbl.State.ToString)
                For Each fld As SBOField In tbl.Fields.FieldsCollection
                    xml.WriteStartElement("Field")
                    xml.WriteAttributeString("Name", Nothing, fld.Name.ToString)
                    xml.WriteAttributeString("Description", Nothing, fld.Description.ToString)
                    xml.WriteAttributeString("DataType", Nothing, fld.DataType.ToString)
                    xml.WriteAttributeString("SubType", Nothing, fld.SubType.ToString)
                    xml.WriteAttributeString("EditSize", Nothing, fld.EditSize.ToString)
                    ' DefaultValue and LinkTable start as empty strings in SBOField, so fields
                    ' that never set them still write empty attributes.
                    xml.WriteAttributeString("DefValue", Nothing, fld.DefaultValue.ToString)
                    xml.WriteAttributeString("LinkTable", Nothing, fld.LinkTable.ToString)
                    For Each vv As SBOValidValue In fld.ValidValues.ValidvaluesCollection
                        xml.WriteStartElement("ValidValue")
                        xml.WriteAttributeString("Value", Nothing, vv.Value.ToString)
                        xml.WriteAttributeString("Description", Nothing, vv.Description.ToString)
                        xml.WriteEndElement()
                    Next
                    xml.WriteEndElement()
                Next
                xml.WriteEndElement()
            Next
            xml.WriteEndElement()
            xml = Nothing
            _ErrCode = 0
            _ErrMsg = "OK"
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same element layout as InsertTableStructure, wrapped in a Structure root element
    ''' followed by an empty UserDefineObject element.
    ''' </summary>
    Private Sub SaveToXML(ByVal xmlPath As String)
        Dim xml As XmlTextWriter = Nothing
        Dim tbl As SBOTable
        Dim fld As SBOField
        Dim vv As SBOValidValue
        Try
            ' The file-name constructor creates the file or overwrites an existing one;
            ' Encoding.Unicode writes UTF-16 text.
            xml = New XmlTextWriter(xmlPath, System.Text.Encoding.Unicode)
            With xml
                .Formatting = Formatting.Indented
                .Indentation = 5
                .IndentChar = " "
                ' True marks the XML declaration as standalone="yes".
                .WriteStartDocument(True)
                .WriteComment("contact@mail.example")
                .WriteStartElement("Structure")
                .WriteStartElement("TableStructure")
                ' Collection enumeration follows insertion order. Tables, fields and values are
                ' therefore written in the order they were loaded or added, and an Item
                ' replacement appears last.
                For Each tbl In _tables.TablesCollection
                    .WriteStartElement("Table")
                    .WriteAttributeString("Name", Nothing, tbl.Name.ToString)
                    .WriteAttributeString("Description", Nothing, tbl.Description.ToString)
                    .WriteAttributeString("Type", Nothing, tbl.Type.ToString)
                    .WriteAttributeString("State", Nothing, tbl.State.ToString)
                    For Each fld In tbl.Fields.FieldsCollection

                        .WriteStartElement("Field")
                        .WriteAttributeString("Name", Nothing, fld.Name.ToString)
                        .WriteAttributeString("Description", Nothing, fld.Description.ToString)
                        .WriteAttributeString("DataType", Nothing, fld.DataType.ToString)
                        .WriteAttributeString("SubType", Nothing, fld.SubType.ToString)
                        .WriteAttributeString("EditSize", Nothing, fld.EditSize.ToString)
                        .WriteAttributeString("DefValue", Nothing, fld.DefaultValue.ToString)
                        .WriteAttributeString("LinkTable", Nothing, fld.LinkTable.ToString)
                        For Each vv In fld.ValidValues.ValidvaluesCollection
                            .WriteStartElement("ValidValue")
                            .WriteAttributeString("Value", Nothing, vv.Value.ToString)
                            .WriteAttributeString("Description", Nothing, vv.Description.ToString)
                            .WriteEndElement()
                        Next
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                Next
                .WriteEndElement()
                .WriteStartElement("UserDefineObject")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndDocument()
                .Close()
            End With
            _ErrCode = 0
            _ErrMsg = "OK"
        Catch ex As Exception
            Throw ex
        Finally
            ' Closes the writer when an exception left it open; on success it was already closed
            ' inside the With block.
            If xml IsNot Nothing Then xml.Close()
            xml = Nothing
            tbl = Nothing
            fld = Nothing
            vv = Nothing
        End Try
    End Sub

#End Region
End Class
''' <summary>
''' Name-keyed collection of tables. Unlike SBOFields, Add and Remove let collection errors escape
''' as exceptions instead of returning an error code.
''' </summary>
Public Class SBOTables
#Region "Private Members"
    Private _tables As New Collection

#End Region

#Region "Public Members"
    Public ReadOnly Property TablesCollection() As Collection
        Get
            Return _tables
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return _tables.Count
        End Get
    End Property

    ''' <summary>
    ''' i may be a 1-based position or a Name key. The setter removes the entry at i and re-adds
    ''' value at the end under value.Name, so a replacement is also re-keyed. If the new Name
    ''' already belongs to another entry, the add throws after the old entry has been removed.
    ''' </summary>
    Default Public Property Item(ByVal i As Object) As SBOTable
        Get
            Return _tables.Item(i)
        End Get
        Set(ByVal value As SBOTable)
            _tables.Remove(i)
            _tables.Add(value, value.Name)
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns the table's Name, which is also its key. A Name already present, compared ignoring
    ''' case, throws ArgumentException.
    ''' </summary>
    Public Function Add(ByVal Table As SBOTable)
        Try
            _tables.Add(Table, Table.Name)
            Return Table.Name
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Key may be a Name or a 1-based position; a key that is not present throws.
    ''' </summary>
    Public Function Remove(ByVal Key) As Object
        Try
            _tables.Remove(Key)
            Return 0
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region


End Class

''' <summary>
''' Type and State are stored as the enum's numeric text and converted back with CInt on read, so
''' one that was never set reads as 0.
''' </summary>
Public Class SBOTable
#Region "Private Members"
    Private _tName As String
    Private _tDesc As String
    Private _tType As String
    Private _tState As String
    ''' <summary>
    ''' Each table starts with its own empty field collection.
    ''' </summary>
    Private _fields As New SBOFields

#End Region

#Region "Public Members"
    Public Property Name() As String
        Get
            Return _tName
        End Get
        Set(ByVal value As String)
            _tName = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _tDesc
        End Get
        Set(ByVal value As String)
            _tDesc = value
        End Set
    End Property
    Public Property Type() As SBOTableType
        Get
            Return CInt(_tType)
        End Get
        Set(ByVal value As SBOTableType)
            _tType = CStr(value)
        End Set
    End Property
    Public Property State() As SBOTableState
        Get
            Return CInt(_tState)
        End Get
        Set(ByVal value As SBOTableState)
            _tState = CStr(value)
        End Set
    End Property
 
    Public Property Fields() As SBOFields
        Get
            Return _fields
        End Get
        Set(ByVal value As SBOFields)
            _fields = value
        End Set
    End Property

#End Region

#Region "Contructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region


End Class

''' <summary>
''' Name-keyed collection of fields. Unlike SBOTables, Add and Remove catch collection errors and
''' report them through a sentinel return value plus LastError.
''' </summary>
Public Class SBOFields
#Region "Private Members"
    Private _fields As New Collection
    Private _Err As String
#End Region

#Region "Public Members"
    Public ReadOnly Property FieldsCollection() As Collection
        Get
            Return _fields
        End Get
    End Property
    Public ReadOnly Property LastError() As String
        Get
            Return _Err
        End Get
    End Property
    ''' <summary>
    ''' Count is private, so outside callers count fields through FieldsCollection.Count.
    ''' </summary>
    Private ReadOnly Property Count() As Integer
        Get
            Return _fields.Count
        End Get
    End Property
    ''' <summary>
    ''' Accepts only a 1-based position, not a Name key. The setter moves the replaced field to the
    ''' end, keyed by its new Name.
    ''' </summary>
    Default Public Property Item(ByVal i As Integer) As SBOField
        Get
            Return _fields.Item(i)
        End Get
        Set(ByVal value As SBOField)
            _fields.Remove(i)
            _fields.Add(value, value.Name)
        End Set
    End Property
#End Region

#Region "Contructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns Field.Name on success. On failure it returns the string "-1" and sets LastError, for
    ''' example when another field's Name differs from this one only in case.
    ''' </summary>
    Public Function Add(ByVal Field As SBOField)
        Try
            _fields.Add(Field, Field.Name)
            Return Field.Name
        Catch ex As Exception
            _Err = ex.Message
            Return "-1"
        End Try
    End Function
    ''' <summary>
    ''' Returns 0, or returns -1 and sets LastError when the key is not present.
    ''' </summary>
    Public Function Remove(ByVal Key) As Integer
        Try
            _fields.Remove(Key)
            Return 0
        Catch ex As Exception
            _Err = ex.Message
            Return -1
        End Try
    End Function
#End Region
End Class
''' <summary>
''' The enum and size properties are kept as strings and converted on each access. TableName is the
''' owning table's name as filled in by the loader.
''' </summary>
Public Class SBOField
#Region "Private Members"
    Private _tName As String
    Private _fName As String
    Private _fDesc As String
    Private _fDatatype As String
    Private _fSubtype As String
    ''' <summary>
    ''' EditSize round-trips through CStr and CInt, so a value that was never set reads back as 0.
    ''' </summary>
    Private _fEditsize As String
    Private _fDefvalue As String = ""
    Private _fLinkTable As String = ""
    Private _ValidValues As New SBOValidValues

#End Region

#Region "Public Members"
    Public Property TableName() As String
        Get
            Return _tName
        End Get
        Set(ByVal value As String)
            _tName = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _fName
        End Get
        Set(ByVal value As String)
            _fName = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _fDesc
        End Get
        Set(ByVal value As String)
            _fDesc = value
        End Set
    End Property
    Public Property DataType() As SBOFieldDataType
        Get
            Return CInt(_fDatatype)
        End Get
        Set(ByVal value As SBOFieldDataType)
            _fDatatype = CStr(value)
        End Set
    End Property
    Public Property SubType() As SBOFieldSubType
        Get
            Return CInt(_fSubtype)
        End Get
        Set(ByVal value As SBOFieldSubType)
            _fSubtype = CStr(value)
        End Set
    End Property
    Public Property EditSize() As Integer
        Get
            Return CInt(_fEditsize)
        End Get
        Set(ByVal value As Integer)
            _fEditsize = CStr(value)
        End Set
    End Property
    Public Property LinkTable() As String
        Get
            Return _fLinkTable
        End Get
        Set(ByVal value As String)
            _fLinkTable = value
        End Set
    End Property
    Public Property DefaultValue() As String
        Get
            Return _fDefvalue
        End Get
        Set(ByVal value As String)
            _fDefvalue = value
        End Set
    End Property
    Public Property ValidValues() As SBOValidValues
        Get
            Return _ValidValues
        End Get
        Set(ByVal value As SBOValidValues)
            _ValidValues = value
        End Set
    End Property

#End Region

#Region "Contructor"
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

End Class

''' <summary>
''' Values are keyed by their Value text, so within one field each Value must be unique, ignoring
''' case.
''' </summary>
Public Class SBOValidValues
    Private _ValidValues As New Collection
#Region "Public Members"
    Public ReadOnly Property ValidvaluesCollection() As Collection
        Get
            Return _ValidValues
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return _ValidValues.Count
        End Get
    End Property
    Default Public Property Item(ByVal i As Object) As SBOValidValue
        Get
            Return _ValidValues.Item(i)
        End Get
        Set(ByVal value As SBOValidValue)
            ' Replacing re-adds the entry at the end under its Value.
            _ValidValues.Remove(i)
            _ValidValues.Add(value, value.Value)
        End Set
    End Property

#End Region

#Region "Contructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns the value's Index property as the caller set it, not its position in the collection.
    ''' A duplicate Value throws.
    ''' </summary>
    Public Function Add(ByVal ValidValues As SBOValidValue)
        Try
            _ValidValues.Add(ValidValues, ValidValues.Value)
            Return ValidValues.Index
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Remove(ByVal Key) As Integer
        Try
            _ValidValues.Remove(Key)
            Return 0
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region


End Class
''' <summary>
''' Index is a caller-maintained number. Nothing in this class assigns it, so it stays 0 unless set.
''' </summary>
Public Class SBOValidValue
#Region "Private Members"
    Private _Value As String
    Private _Desc As String
    Private _Index As Integer
#End Region

#Region "Public Members"
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal Value As String)
            _Value = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Desc
        End Get
        Set(ByVal Value As String)
            _Desc = Value
        End Set
    End Property
#End Region

#Region "Contructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
End Namespace
