' Holds an in-memory model of user-defined objects and converts it to and from XML.
' ObjectStructure owns one UserDefineObjects collection, keyed by object code. Each
' UserDefineObject in it owns keyed lists of child tables, find columns and form columns. Load
' reads a file through CreateStruture, which appends every Object element it finds to that
' collection. InsertObjectStructure writes the same tree into a caller's XmlTextWriter. Both
' record their outcome in LastErrorCode and LastErrorMessage (0 and "OK", or -1 and the exception
' message) instead of throwing, so callers must check those after each call.
Namespace ObjectStructure
Public Class ObjectStructure
#Region "Private Variables"
    ''' <summary>
    ''' Set by CreateStruture from the loaded XmlDocument's node name; InsertObjectStructure does
    ''' not write it out.
    ''' </summary>
    Private _ObjectStructureName As String
    ''' <summary>
    ''' Created empty in the constructor and only appended to by loads, so loading a second file
    ''' adds to the objects already held. A code that is already present is rejected by the keyed
    ''' collection.
    ''' </summary>
    Private _UserDefineObjects As UserDefineObjects
    ''' <summary>
    ''' These two fields hold the outcome of the last CreateStruture or InsertObjectStructure call:
    ''' 0 with "OK" on success, or -1 with the exception text on failure. They keep their defaults
    ''' (0 and Nothing) until one of those runs.
    ''' </summary>
    Private _ErrCode As Integer
    Private _ErrMsg As String
#End Region

#Region "Properties"
#Region "Constructor"
    Public Sub New()
        _UserDefineObjects = New UserDefineObjects
    End Sub
#End Region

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

#Region "ObjectStructureName"
    Public Property ObjectStructureName() As String
        Get
            Return _ObjectStructureName
        End Get
        Set(ByVal Value As String)
            _ObjectStructureName = Value
        End Set
    End Property
#End Region

#Region "UserDefineObjects"
    Public Property UserDefineObjects() As UserDefineObjects
        Get
            Return _UserDefineObjects
        End Get
        Set(ByVal Value As UserDefineObjects)
            _UserDefineObjects = Value
        End Set
    End Property
#End Region
#End Region

#Region "Method"

#Region "Load"
    ''' <summary>
    ''' Only a missing file raises an exception here. Parse, attribute and enum errors inside
    ''' CreateStruture are caught and reported through LastErrorCode, so check it after Load
    ''' returns.
    ''' </summary>
    Public Sub Load(ByVal xmlPath As String)
        If System.IO.File.Exists(xmlPath) = True Then
            CreateStruture(xmlPath)
        Else
            Throw New System.Exception("File not found: " & xmlPath)
        End If
    End Sub
#End Region

#Region "Save"
    Public Sub Save(ByVal xmlPath As String)
    End Sub
#End Region

#Region "InsertObjectStructure"
    ''' <summary>
    ''' Writes only the ObjectStructure element and its descendants. The caller opens the writer,
    ''' including any document start, and finishes it afterwards.
    ''' </summary>
    Public Sub InsertObjectStructure(ByRef xmlFile As Xml.XmlTextWriter)
        Dim UserDefineObject As New UserDefineObject, ChildTable As New ChildTable
        Dim FindColumn As New FindColumn, FormColumn As New FormColumn
        Try
            With xmlFile
                ' The tree written here is one Object element per entry, each holding ChildTables,
                ' FindColumns and FormColumns elements. This is the shape CreateStruture reads
                ' back by element and attribute name.
                .WriteStartElement("ObjectStructure")

                For Each UserDefineObject In _UserDefineObjects.UserDefineObjectsCollection
                    .WriteStartElement("Object")
                    ' Calling ToString on a Nothing string property raises NullReferenceException.
                    ' The Catch turns that into LastErrorCode -1, with the writer left partway
                    ' through an element.
                    .WriteAttributeString("Code", Nothing, UserDefineObject.Code.ToString)
                    .WriteAttributeString("Name", Nothing, UserDefineObject.Name.ToString)
                    .WriteAttributeString("TableName", Nothing, UserDefineObject.TableName.ToString)
                    ' Casting to System.Enum makes ToString emit the member name, e.g.
                    ' SBOYesNo.Yes becomes "Yes". That is the text Enum.Parse in CreateStruture
                    ' expects when the file is read back.
                    .WriteAttributeString("ObjectType", Nothing, CType(UserDefineObject.ObjectType, System.Enum).ToString)
                    .WriteAttributeString("LogTableName", Nothing, UserDefineObject.LogTableName.ToString)
                    .WriteAttributeString("CanCancel", Nothing, CType(UserDefineObject.CanCancel, System.Enum).ToString)
                    .WriteAttributeString("CanClose", Nothing, CType(UserDefineObject.CanClose, System.Enum).ToString)
                    .WriteAttributeString("CanDelete", Nothing, CType(UserDefineObject.CanDelete, System.Enum).ToString)
                    .WriteAttributeString("CanYearTransfer", Nothing, CType(UserDefineObject.CanYearTransfer, System.Enum).ToString)
                    .WriteAttributeString("ManageSeries", Nothing, CType(UserDefineObject.ManageSeries, System.Enum).ToString)
                    ' All three list elements are written for every object, even when a list is
                    ' empty. The reader matches them by name, so their order does not matter.
                    .WriteStartElement("ChildTables")
                    For Each ChildTable In UserDefineObject.ChildTables.ChildTableCollection
                        .WriteStartElement("ChildTable")
                        .WriteAttributeString("TableName", Nothing, ChildTable.TableName.ToString)
                        .WriteAttributeString("LogTableName", Nothing, ChildTable.LogTableName.ToString)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                    .WriteStartElement("FindColumns")
                    For Each FindColumn In UserDefineObject.FindColumns.FindColumnCollection
                        .WriteStartElement("FindColumn")
                        .WriteAttributeString("ColumnAlias", Nothing, FindColumn.ColumnAlias.ToString)
                        .WriteAttributeString("ColumnDescription", Nothing, FindColumn.ColumnDescription.ToString)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                    .WriteStartElement("FormColumns")
                    For Each FormColumn In UserDefineObject.FormColumns.FormColumnCollection
                        .WriteStartElement("FormColumn")
                        .WriteAttributeString("ColumnAlias", Nothing, FormColumn.ColumnAlias.ToString)
                        .WriteAttributeString("ColumnDescription", Nothing, FormColumn.ColumnDescription.ToString)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                    ' Closes the Object element opened at the top of this iteration. The three
                    ' earlier WriteEndElement calls in the loop close the list elements.
                    .WriteEndElement()
                Next

                .WriteEndElement()
            End With
            _ErrCode = 0
            _ErrMsg = "OK"
        Catch ex As Exception
            _ErrCode = -1
            _ErrMsg = ex.Message
        End Try
    End Sub
#End Region
#End Region

#Region "Private Method"
    ''' <summary>
    ''' Builds one UserDefineObject per Object element, reading its scalar attributes first and then
    ''' its ChildTables, FindColumns and FormColumns children. Any exception ends the load with
    ''' LastErrorCode -1. Objects already added to _UserDefineObjects stay there, so a failed load
    ''' can leave a partial structure.
    ''' </summary>
    Private Sub CreateStruture(ByVal xmlPath$)
        Dim xmlFile As New Xml.XmlDocument
        Dim xmlObjectNode, xmlPropertyNode, xmlChildTableNode, xmlFindColumnNode As Xml.XmlNode
        Dim xmlFormColumnNode As Xml.XmlNode
        Dim xmlChildTableNodeList, xmlFindColumnNodeList, xmlFormColumnNodeList As Xml.XmlNodeList
        Dim xmlPropertyNodeList As Xml.XmlNodeList
        Dim ChildTable As ChildTable
        Dim FindColumn As FindColumn
        Dim FormColumn As FormColumn
        Dim Element As UserDefineObject
        Dim UserDefineObjectNodeList As Xml.XmlNodeList
        Try
            ' With no resolver, Load does not fetch external DTDs or entities that the file
            ' references.
            xmlFile.XmlResolver = Nothing
            xmlFile.Load(xmlPath)
            _ObjectStructureName = xmlFile.Name
            ' GetElementsByTagName searches the whole document in document order. An Object
            ' element at any depth is loaded, not only direct children of the root.
            UserDefineObjectNodeList = xmlFile.GetElementsByTagName("Object")
            For Each xmlObjectNode In UserDefineObjectNodeList
                Element = New UserDefineObject
                ' Attributes("Code") is Nothing when the attribute is absent, so reading .Value
                ' raises NullReferenceException and aborts the load. Every attribute read in this
                ' block is therefore required.
                Element.Code = xmlObjectNode.Attributes("Code").Value
                Element.Name = xmlObjectNode.Attributes("Name").Value
                Element.TableName = xmlObjectNode.Attributes("TableName").Value
                ' Enum.Parse is case-sensitive here and throws ArgumentException for a name that
                ' is not a member, e.g. "yes" instead of "Yes". A numeric string such as "1" is
                ' also accepted.
                Element.CanCancel = CType([Enum].Parse(GetType(SBOYesNo), xmlObjectNode.Attributes("CanCancel").Value), SBOYesNo)
                Element.CanClose = CType([Enum].Parse(GetType(SBOYesNo), xmlObjectNode.Attributes("CanClose").Value), SBOYesNo)
                Element.CanDelete = CType([Enum].Parse(GetType(SBOYesNo), xmlObjectNode.Attributes("CanDelete").Value), SBOYesNo)
                Element.CanYearTransfer = CType([Enum].Parse(GetType(SBOYesNo), xmlObjectNode.Attributes("CanYearTransfer").Value), SBOYesNo)
                Element.ManageSeries = CType([Enum].Parse(GetType(SBOYesNo), xmlObjectNode.Attributes("ManageSeries").Value), SBOYesNo)
                Element.ObjectType = CType([Enum].Parse(GetType(SBOObjectType), xmlObjectNode.Attributes("ObjectType").Value), SBOObjectType)
                Element.LogTableName = xmlObjectNode.Attributes("LogTableName").Value
                ' The Select Case skips child elements with any other name, so extra sections
                ' inside an Object are ignored.
                For Each xmlPropertyNode In xmlObjectNode.ChildNodes
                    Select Case xmlPropertyNode.Name
                        Case "ChildTables"
                            xmlChildTableNodeList = xmlPropertyNode.ChildNodes()
                            For Each xmlChildTableNode In xmlChildTableNodeList
                                ChildTable = New ChildTable
                                ChildTable.TableName = xmlChildTableNode.Attributes("TableName").Value
                                ChildTable.LogTableName = xmlChildTableNode.Attributes("LogTableName").Value
                                ' Add returns -1 instead of throwing when the TableName is already
                                ' present, and that result is not checked. A repeated child table
                                ' is therefore dropped without any error being recorded.
                                Element.ChildTables.Add(ChildTable)
                            Next
                        Case "FindColumns"
                            xmlChildTableNodeList = xmlPropertyNode.ChildNodes()
                            For Each xmlFindColumnNode In xmlChildTableNodeList
                                FindColumn = New FindColumn
                                FindColumn.ColumnAlias = xmlFindColumnNode.Attributes("ColumnAlias").Value
                                FindColumn.ColumnDescription = xmlFindColumnNode.Attributes("ColumnDescription").Value

                                ' As with child tables, a repeated ColumnAlias makes Add return
                                ' -1, which is ignored, so only the first column with that alias
                                ' is kept.
                                Element.FindColumns.Add(FindColumn)
                            Next
                        Case "FormColumns"
                            xmlChildTableNodeList = xmlPropertyNode.ChildNodes()
                            For Each xmlFormColumnNode In xmlChildTableNodeList
                                FormColumn = New FormColumn
                                FormColumn.ColumnAlias = xmlFormColumnNode.Attributes("ColumnAlias").Value
                                FormColumn.ColumnDescription = xmlFormColumnNode.Attributes("ColumnDescription").Value

                                ' The same duplicate-alias rule applies to form columns: the first
                                ' one with a given ColumnAlias wins.
                                Element.FormColumns.Add(FormColumn)
                            Next
                        End Select
                Next
                ' The object is added only after all its child sections are read. A duplicate Code
                ' makes Add return "-1", which is ignored, so the first object with that code is
                ' kept and the later one discarded.
                _UserDefineObjects.Add(Element)
            Next
            _ErrCode = 0
            _ErrMsg = "OK"
        Catch ex As Exception
            _ErrCode = -1
            _ErrMsg = ex.Message
        Finally
            xmlObjectNode = Nothing
            xmlChildTableNode = Nothing
            xmlFindColumnNode = Nothing
            xmlFormColumnNode = Nothing
            UserDefineObjectNodeList = Nothing
            xmlPropertyNodeList = Nothing
            xmlFormColumnNodeList = Nothing
            xmlFindColumnNodeList = Nothing
            xmlChildTableNodeList = Nothing
            xmlPropertyNode = Nothing
            Element = Nothing
            ChildTable = Nothing
            FindColumn = Nothing
            FormColumn = Nothing
        End Try
    End Sub
#End Region
End Class

#Region "UserDefine Objects"
''' <summary>
''' Wraps a Microsoft.VisualBasic.Collection of UserDefineObject entries keyed by Code. Its key
''' lookup is case-insensitive, so codes that differ only in case count as duplicates.
''' </summary>
Public Class UserDefineObjects
#Region "Private Variables"
    Private _UserDefineObjects As New Collection
#End Region

#Region "Properties"
#Region "UserDefineObjectsCollection"
    ''' <summary>
    ''' Returns the underlying collection itself. InsertObjectStructure and InSBO enumerate it
    ''' directly, and a caller changing it this way bypasses the keyed Add below.
    ''' </summary>
    Public Property UserDefineObjectsCollection() As Collection
        Get
            Return _UserDefineObjects
        End Get
        Set(ByVal Value As Collection)
            _UserDefineObjects = Value
        End Set
    End Property
#End Region

#Region "UserDefineObjects"
    ''' <summary>
    ''' i may be a 1-based integer position or a Code string, since the Collection accepts both.
    ''' </summary>
    Default Public Property UserDefineObjects(ByVal i As Object) As UserDefineObject
        Get
            Return CType(_UserDefineObjects.Item(i), UserDefineObject)
        End Get
        Set(ByVal Value As UserDefineObject)
            ' The setter removes the entry named by i and re-adds Value under its own Code, so the
            ' replaced item moves to the end of the collection. If Value.Code already belongs to
            ' another entry, the Add throws after the removal has already happened.
            _UserDefineObjects.Remove(i)
            _UserDefineObjects.Add(Value, Value.Code)
        End Set
    End Property
#End Region

#Region "Count"
    Public ReadOnly Property Count() As Integer
        Get
            Return _UserDefineObjects.Count()
        End Get
    End Property
#End Region
#End Region

#Region "Function"
#Region "Add"
    ''' <summary>
    ''' Returns the object's Name on success and the string "-1" on any failure, such as a duplicate
    ''' Code or a Nothing argument. Callers detect failure by comparing against "-1" rather than
    ''' catching an exception.
    ''' </summary>
    Public Function Add(ByVal UserDefineObject As UserDefineObject) As Object
        Try
            _UserDefineObjects.Add(UserDefineObject, UserDefineObject.Code)
            Add = UserDefineObject.Name
        Catch ex As Exception
            Add = "-1"
        End Try
    End Function
#End Region

#Region "Remove"
    ''' <summary>
    ''' Returns 0 on success, and -1 when the key or position is not in the collection.
    ''' </summary>
    Public Function Remove(ByVal Key As Object) As Object
        Try
            _UserDefineObjects.Remove(Key)
            Return 0
        Catch ex As Exception
            Remove = -1
        End Try
    End Function
#End Region
#End Region
End Class

''' <summary>
''' Represents one user-defined object: its scalar settings, which round-trip through XML, plus
''' three keyed lists. CanCreateDefaultForm, CanFind and CanLog have no setters; they are derived
''' from the lists and LogTableName and are never stored in the file.
''' </summary>
Public Class UserDefineObject
#Region "Private Variables"
    Private _Code As String
    Private _Name As String
    Private _TableName As String
    Private _CanCancel As SBOYesNo
    Private _CanClose As SBOYesNo
    Private _CanCreateDefaultForm As SBOYesNo
    Private _CanDelete As SBOYesNo
    Private _CanFind As SBOYesNo
    Private _CanYearTransfer As SBOYesNo
    ''' <summary>
    ''' The three list fields are created with the object, so they are non-Nothing unless a caller
    ''' assigns Nothing through their setters.
    ''' </summary>
    Private _ChildTables As New ChildTables
    Private _ExtensionName As String
    Private _FindColumns As New FindColumns
    Private _FormColumns As New FormColumns
    Private _LogTableName As String
    Private _ManageSeries As SBOYesNo
    Private _ObjectType As SBOObjectType
    Private _OverwriteDllfile As String
#End Region

#Region "Properties"
#Region "LogTableName"
    Public Property LogTableName() As String
        Get
            Return _LogTableName
        End Get
        Set(ByVal Value As String)
            _LogTableName = Value
        End Set
    End Property
#End Region

#Region "Code"
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property
#End Region

#Region "Name"
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
#End Region

#Region "TableName"
    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal Value As String)
            _TableName = Value
        End Set
    End Property
#End Region

#Region "CanClose"
    Public Property CanClose() As SBOYesNo
        Get
            Return _CanClose
        End Get
        Set(ByVal Value As SBOYesNo)
            _CanClose = Value
        End Set
    End Property
#End Region

#Region "CanCancel"
    Public Property CanCancel() As SBOYesNo
        Get
            Return _CanCancel
        End Get
        Set(ByVal Value As SBOYesNo)
            _CanCancel = Value
        End Set
    End Property
#End Region

#Region "CanCreateDefaultForm"
    ''' <summary>
    ''' Returns Yes exactly when at least one form column is present. For example, an object loaded
    ''' with an empty FormColumns element reports No.
    ''' </summary>
    Public ReadOnly Property CanCreateDefaultForm() As SBOYesNo
        Get
            If _FormColumns.Count > 0 Then
                Return SBOYesNo.Yes
            Else
                Return SBOYesNo.No
            End If
        End Get
    End Property
#End Region

#Region "CanDelete"
    Public Property CanDelete() As SBOYesNo
        Get
            Return _CanDelete
        End Get
        Set(ByVal Value As SBOYesNo)
            _CanDelete = Value
        End Set
    End Property
#End Region

#Region "CanFind"
    ''' <summary>
    ''' Follows the same rule as CanCreateDefaultForm, driven by the find-column count.
    ''' </summary>
    Public ReadOnly Property CanFind() As SBOYesNo
        Get
            If _FindColumns.Count > 0 Then
                Return SBOYesNo.Yes
            Else
                Return SBOYesNo.No
            End If
        End Get
    End Property
#End Region

#Region "CanLog"
    Public ReadOnly Property CanLog() As SBOYesNo
        Get
            ' In VB a Nothing string compares equal to "", so an unset LogTableName yields No,
            ' just like an empty one. Any non-empty name, even a single space, yields Yes.
            If _LogTableName <> "" Then
                Return SBOYesNo.Yes
            Else
                Return SBOYesNo.No
            End If
        End Get
    End Property
#End Region

#Region "CanYearTransfer"
    Public Property CanYearTransfer() As SBOYesNo
        Get
            Return _CanYearTransfer
        End Get
        Set(ByVal Value As SBOYesNo)
            _CanYearTransfer = Value
        End Set
    End Property
#End Region

#Region "ManageSeries"
    Public Property ManageSeries() As SBOYesNo
        Get
            Return _ManageSeries
        End Get
        Set(ByVal Value As SBOYesNo)
            _ManageSeries = Value
        End Set
    End Property
#End Region

#Region "ChildTables"
    Public Property ChildTables() As ChildTables
        Get
            Return _ChildTables
        End Get
        Set(ByVal Value As ChildTables)
            _ChildTables = Value
        End Set
    End Property
#End Region

#Region "FindColumns"
    Public Property FindColumns() As FindColumns
        Get
            Return _FindColumns
        End Get
        Set(ByVal Value As FindColumns)
            _FindColumns = Value
        End Set
    End Property
#End Region

#Region "FormColumns"
    Public Property FormColumns() As FormColumns
        Get
            Return _FormColumns
        End Get
        Set(ByVal Value As FormColumns)
            _FormColumns = Value
        End Set
    End Property
#End Region

#Region "ObjectType"
    Public Property ObjectType() As SBOObjectType
        Get
            Return _ObjectType
        End Get
        Set(ByVal Value As SBOObjectType)
            _ObjectType = Value
        End Set
    End Property
#End Region
#End Region
End Class
#End Region

#Region "Child Tables"
''' <summary>
''' Keyed list of child tables. The key is TableName, so each table name appears at most once,
''' compared case-insensitively.
''' </summary>
Public Class ChildTables
#Region "Private Variables"
    Private _ChildTables As New Collection
#End Region

#Region "Properties"
#Region "Count"
    Public ReadOnly Property Count() As Integer
        Get
            Return _ChildTables.Count
        End Get
    End Property
#End Region

#Region "ChildTableCollection"
    Public Property ChildTableCollection() As Collection
        Get
            Return _ChildTables
        End Get
        Set(ByVal Value As Collection)
            _ChildTables = Value
        End Set
    End Property
#End Region

#Region "Add"
    ''' <summary>
    ''' Returns 0 when the table is stored and -1 when the collection rejects it, e.g. for a
    ''' TableName already present; no exception escapes.
    ''' </summary>
    Public Function Add(ByVal ChildTable As ChildTable) As Integer
        Try
            _ChildTables.Add(ChildTable, ChildTable.TableName)
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
#End Region
#End Region
End Class

Public Class ChildTable
#Region "Private Variables"
    Private _TableName As String
    Private _LogTableName As String
#End Region

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
#Region "TableName"
    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property
#End Region

#Region "LogTableName"
    Public Property LogTableName() As String
        Get
            Return _LogTableName
        End Get
        Set(ByVal value As String)
            _LogTableName = value
        End Set
    End Property
#End Region
#End Region
End Class
#End Region

#Region "Find Columns"
''' <summary>
''' Find-column list keyed by ColumnAlias. Its Count drives UserDefineObject.CanFind.
''' </summary>
Public Class FindColumns
#Region "Private Variables"
    Private _FindColumns As New Collection
#End Region

#Region "Properties"
#Region "Count"
    Public ReadOnly Property Count() As Integer
        Get
            Return _FindColumns.Count
        End Get
    End Property
#End Region

#Region "FindColumnCollection"
    Public Property FindColumnCollection() As Collection
        Get
            Return _FindColumns
        End Get
        Set(ByVal Value As Collection)
            _FindColumns = Value
        End Set
    End Property
#End Region

#Region "Add"
    ''' <summary>
    ''' Returns 0 or -1, like ChildTables.Add; a second column with the same alias is rejected.
    ''' </summary>
    Public Function Add(ByVal FindColumn As FindColumn) As Integer
        Try
            _FindColumns.Add(FindColumn, FindColumn.ColumnAlias)
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
#End Region
#End Region
End Class

Public Class FindColumn
#Region "Private Variables"
    Private _ColumnAlias As String
    Private _ColumnDescription As String
#End Region

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
#Region "ColumnDescription"
    Public Property ColumnDescription() As String
        Get
            Return _ColumnDescription
        End Get
        Set(ByVal Value As String)
            _ColumnDescription = Value
        End Set
    End Property
#End Region

#Region "ColumnAlias"
    Public Property ColumnAlias() As String
        Get
            Return _ColumnAlias
        End Get
        Set(ByVal Value As String)
            _ColumnAlias = Value
        End Set
    End Property
#End Region
#End Region
End Class
#End Region

#Region "Form Columns"
''' <summary>
''' Form-column list keyed by ColumnAlias. Its Count drives UserDefineObject.CanCreateDefaultForm.
''' </summary>
Public Class FormColumns
#Region "Private Variables"
    Private _FormColumns As New Collection
#End Region

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
#Region "Count"
    Public ReadOnly Property Count() As Integer
        Get
            Return _FormColumns.Count
        End Get
    End Property
#End Region

#Region "FormColumnCollection"
    Public Property FormColumnCollection() As Collection
        Get
            Return _FormColumns
        End Get
        Set(ByVal Value As Collection)
            _FormColumns = Value
        End Set
    End Property
#End Region

#Region "Add"
    ''' <summary>
    ''' Follows the same 0 / -1 result and duplicate-alias rule as FindColumns.Add.
    ''' </summary>
    Public Function Add(ByVal FormColumn As FormColumn) As Integer
        Try
            _FormColumns.Add(FormColumn, FormColumn.ColumnAlias)
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
#End Region
#End Region
End Class

''' <summary>
''' Only ColumnAlias and ColumnDescription are carried through the XML and passed on by InSBO.
''' </summary>
Public Class FormColumn
#Region "Private Variables"
    Private _ColumnAlias As String
    Private _ColumnDescription As String
    Private _SonNumber As Integer
#End Region

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
#Region "SonNumber"
    Public Property SonNumber() As Integer
        Get
            Return _SonNumber
        End Get
        Set(ByVal Value As Integer)
            _SonNumber = Value
        End Set
    End Property
#End Region
#Region "ColumnAlias"
    Public Property ColumnAlias() As String
        Get
            Return _ColumnAlias
        End Get
        Set(ByVal Value As String)
            _ColumnAlias = Value
        End Set
    End Property
#End Region

#Region "ColumnDescription"
    Public Property ColumnDescription() As String
        Get
            Return _ColumnDescription
        End Get
        Set(ByVal Value As String)
            _ColumnDescription = Value
        End Set
    End Property
#End Region

#End Region
End Class
#End Region
End Namespace
