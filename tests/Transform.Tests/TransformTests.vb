''' <summary>
''' Transform's jobs (C9-C12) on a new company database: logon through the client, table and object
''' structure import, business-object code, and the structures' XML.
''' </summary>
Public Class TransformTests
    ''' <summary>
    ''' The test output folder; the XML inputs are read from its Data subfolder.
    ''' </summary>
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Runs once, before the class's shared members are first used, and deletes every file in the
    ''' folder whose name begins with "transform-tests.db", so files left by an earlier run are not
    ''' reused.
    ''' </summary>
    Shared Sub New()
        For Each f In Directory.GetFiles(Folder, "transform-tests.db*")
            File.Delete(f)
        Next
    End Sub

    ''' <summary>
    ''' Fails the calling test at once if ConnectUseUI returns False; otherwise it hands back that
    ''' logon object's company.
    ''' </summary>
    Private Shared Function Logon() As SAPbobsCOM.Company
        Dim l As New LogonSBO.LogonSBO
        Assert.True(l.ConnectUseUI())
        Return l.Company
    End Function

    ''' <summary>
    ''' Loads Data\tables.xml into a TableStructure and passes it to SBOTableIn.InSBO, returning its
    ''' code unchanged; every test expects 0.
    ''' </summary>
    Private Shared Function ImportTables(ByVal company As SAPbobsCOM.Company) As Integer
        Dim ts As New TableStructure.TableStructure
        ts.Load(Path.Combine(Folder, "Data", "tables.xml"))
        Dim tableIn As New SBOTableIn
        Return tableIn.InSBO(company, ts)
    End Function

    Private Shared Function ImportObjects(ByVal company As SAPbobsCOM.Company) As Integer
        Dim os As New ObjectStructure.ObjectStructure
        os.Load(Path.Combine(Folder, "Data", "objects.xml"))
        Dim objectIn As New SBOObjectIn
        Return objectIn.InSBO(company, os)
    End Function

    ''' <summary>
    ''' Reads column 0 of the current row right after DoQuery, so each query passed in is written to
    ''' return a single value.
    ''' </summary>
    Private Shared Function Scalar(ByVal company As SAPbobsCOM.Company, ByVal sql As String) As Object
        Dim rs As SAPbobsCOM.Recordset = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(sql)
        Return rs.Fields.Item(0).Value
    End Function

    <Fact>
    Public Sub TableStructureImportCreatesTablesAndFields()
        Dim company = Logon()
        Assert.Equal(0, ImportTables(company))
        Assert.Equal(2, Scalar(company, "SELECT COUNT(*) FROM OUTB WHERE TableName IN ('TF_ORDER', 'TF_ORDER1')"))
        Assert.Equal(3, Scalar(company, "SELECT ObjectType FROM OUTB WHERE TableName = 'TF_ORDER'"))
        ' The header table is expected to carry seven user fields: CardCode, Transport, DueDate,
        ' PickTime, Pieces, Weight and Remarks.
        Assert.Equal(7, Scalar(company, "SELECT COUNT(*) FROM CUFD WHERE TableID = '@TF_ORDER'"))
        Assert.Equal("D", Scalar(company, "SELECT TypeID FROM CUFD WHERE TableID = '@TF_ORDER' AND AliasID = 'PickTime'"))
        Assert.Equal("Land", Scalar(company, "SELECT T1.Descr FROM CUFD T0 INNER JOIN UFD1 T1 ON T0.TableID = T1.TableID AND T0.FieldID = T1.FieldID WHERE T0.AliasID = 'Transport' AND T1.FldValue = 'L'"))
        ' A sum of COUNTs over the user columns is 0 only when none of them holds a non-null
        ' value, as in a table with no rows.
        Assert.Equal(0, Scalar(company, "SELECT COUNT(U_CardCode) + COUNT(U_Transport) + COUNT(U_DueDate) + COUNT(U_PickTime) + COUNT(U_Pieces) + COUNT(U_Weight) + COUNT(U_Remarks) FROM [@TF_ORDER]"))
        Assert.Equal(0, Scalar(company, "SELECT COUNT(DocEntry) + COUNT(LineId) + COUNT(U_Fee) + COUNT(U_Amount) FROM [@TF_ORDER1]"))
    End Sub

    <Fact>
    Public Sub ObjectStructureImportRegistersTheObject()
        Dim company = Logon()
        Assert.Equal(0, ImportTables(company))
        Assert.Equal(0, ImportObjects(company))
        Assert.Equal("TF_ORDER", Scalar(company, "SELECT TableName FROM OUDO WHERE Code = 'TF_ORDER'"))
        Assert.Equal("TF_ORDER1", Scalar(company, "SELECT TableName FROM UDO1 WHERE Code = 'TF_ORDER'"))
        Assert.Equal(1, Scalar(company, "SELECT AutoKey FROM ONNM WHERE ObjectCode = 'TF_ORDER'"))
    End Sub

    <Fact>
    Public Sub SecondImportUpdatesWhatExistsInsteadOfAddingIt()
        Dim company = Logon()
        Assert.Equal(0, ImportTables(company))
        Assert.Equal(0, ImportObjects(company))
        Dim rs As SAPbobsCOM.Recordset = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Overwrites the description so the second import has an existing table to update; the
        ' check below expects "Transport order" back.
        rs.DoQuery("UPDATE OUTB SET Descr = 'old' WHERE TableName = 'TF_ORDER'")
        Assert.Equal(0, ImportTables(company))
        Assert.Equal(0, ImportObjects(company))
        Assert.Equal("Transport order", Scalar(company, "SELECT Descr FROM OUTB WHERE TableName = 'TF_ORDER'"))
        ' Counts across both tables: the header's 7 fields plus the line table's Fee and Amount
        ' give 9. A second import that added fields again would raise this count.
        Assert.Equal(9, Scalar(company, "SELECT COUNT(*) FROM CUFD WHERE TableID LIKE '@TF_ORDER%'"))
        Assert.Equal(3, Scalar(company, "SELECT COUNT(*) FROM UFD1 WHERE TableID = '@TF_ORDER'"))
        Assert.Equal(1, Scalar(company, "SELECT COUNT(*) FROM OUDO WHERE Code = 'TF_ORDER'"))
        Assert.Equal(1, Scalar(company, "SELECT COUNT(*) FROM UDO1 WHERE Code = 'TF_ORDER'"))
    End Sub

    <Fact>
    Public Sub GeneratorWritesTheObjectsCode()
        Dim company = Logon()
        Assert.Equal(0, ImportTables(company))
        Assert.Equal(0, ImportObjects(company))
        ' Points the process's TEMP variable at a new folder named by a GUID, so any temporary
        ' path taken from it after this line is unique to this run.
        Environment.SetEnvironmentVariable("TEMP", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName)
        ' GO returns a file path, and that file is read as UTF-16.
        Dim code = File.ReadAllText(New BusinessObjectGenerator("TF_ORDER", company, "Forwarder.Objects").GO(), Text.Encoding.Unicode)
        Assert.Contains("namespace Forwarder.Objects", code)
        Assert.Contains("public class TF_ORDER", code)
        Assert.Contains("public int DocEntry", code)
        Assert.Contains("public string Transport", code)
        Assert.Contains("public DateTime DueDate", code)
        Assert.Contains("public int PickTime", code)
        Assert.Contains("public int Pieces", code)
        Assert.Contains("public decimal Weight", code)
        Assert.Contains("/// Remarks (U_Remarks)", code)
        ' Amount is a field of the line table TF_ORDER1, so the code written for TF_ORDER must not
        ' mention it.
        Assert.DoesNotContain("Amount", code)
    End Sub

    <Fact>
    Public Sub StructuresSaveAndLoadTheirXmlUnchanged()
        Dim tables = Path.Combine(Folder, "Data", "tables.xml")
        Dim ts As New TableStructure.TableStructure
        ts.Load(tables)
        Dim savedTables = Path.GetTempFileName()
        ts.Save(savedTables)
        Assert.Equal(File.ReadAllText(tables), File.ReadAllText(savedTables))

        Dim objects = Path.Combine(Folder, "Data", "objects.xml")
        Dim os As New ObjectStructure.ObjectStructure
        os.Load(objects)
        Dim savedObjects = Path.GetTempFileName()
        ' The writer's settings must match the layout of objects.xml for the text comparison below
        ' to succeed: UTF-16, five-space indent, a standalone declaration and a UserDefineObject
        ' root.
        Dim xml As New Xml.XmlTextWriter(savedObjects, Text.Encoding.Unicode)
        xml.Formatting = Xml.Formatting.Indented
        xml.Indentation = 5
        xml.WriteStartDocument(True)
        xml.WriteStartElement("UserDefineObject")
        os.InsertObjectStructure(xml)
        xml.WriteEndElement()
        xml.Close()
        ' InsertObjectStructure reports failure through LastErrorCode rather than by throwing, so
        ' the code is checked before the contents are compared.
        Assert.Equal(0, os.LastErrorCode)
        Assert.Equal(File.ReadAllText(objects), File.ReadAllText(savedObjects))
    End Sub
End Class
