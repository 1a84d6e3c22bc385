' Generates a C# class source file for one user-defined object. The constructor reads the object's
' metadata through the DI API and must run first, since it sets the table name and the
' FieldFactory. GO then writes a namespace and class wrapper to the TEMP folder, fills it with
' template text and one property per user field of the main table, and returns the file path.
Imports SAPbobsCOM
Imports System.IO


Public Class BusinessObjectGenerator
  Private SBOCompany As Company
  Private _udoName As String
  Private formType As String
  Private tableName As String
  Private udoType As BoUDOObjType
  ''' <summary>
  ''' Holds only the non-empty child table names, in the metadata's line order.
  ''' </summary>
  Private childTableNames As New ArrayList
  Private tmpDir As String
  Private rootDir As String
  Private [NameSpace] As String
  Private FieldFactory As FieldFactory

#Region "Construct"
  Public Sub New(ByVal udoname As String, ByVal B1Company As Company, ByVal [NameSpace] As String)
    _udoName = udoname
    formType = udoname
    SBOCompany = B1Company
    ' get table name and object type from oUserObjectsMD table
    Dim mds As UserObjectsMD = DirectCast(SBOCompany.GetBusinessObject(BoObjectTypes.oUserObjectsMD), UserObjectsMD)
    ' An unknown object code throws after the metadata object is released, so no instance is built
    ' without a table name.
    If Not mds.GetByKey(udoname) Then
      mds = Nothing
      GC.Collect()
      GC.WaitForPendingFinalizers()

      Throw New Exception("No table.")
    End If

    tableName = mds.TableName
    udoType = mds.ObjectType
    Me.NameSpace = [NameSpace]
    ' get all child tables
    Dim udoMDChildTables As UserObjectMD_ChildTables = mds.ChildTables
    For i As Integer = 0 To udoMDChildTables.Count - 1
      udoMDChildTables.SetCurrentLine(i)
      If udoMDChildTables.TableName.Length > 0 Then
        childTableNames.Add(udoMDChildTables.TableName)
      End If
    Next
    'get directories
    tmpDir = Environment.GetEnvironmentVariable("TEMP") & "\"
    rootDir = Environment.CurrentDirectory & "\"
    FieldFactory = New FieldFactory()

    ' Dropping the COM reference and forcing collection and finalization lets the runtime release
    ' the underlying COM objects now rather than at some later collection.
    udoMDChildTables = Nothing
    GC.Collect()
    GC.WaitForPendingFinalizers()
  End Sub


#End Region

#Region "Generate Code"
  ''' <summary>
  ''' Writes one filled-in property template per user field of the named table, each followed by a
  ''' blank line. WriteLine on the FieldProperty goes through its ToString override.
  ''' </summary>
  Private Sub generatorObject(ByVal tableName As String, ByVal file As StreamWriter)

    Dim oUserTable As UserTable = SBOCompany.UserTables.Item(tableName)

    For i As Integer = 0 To oUserTable.UserFields.Fields.Count - 1
      Dim B1field As Field = oUserTable.UserFields.Fields.Item(i)
      file.WriteLine(FieldFactory.getFieldProperty(B1field))
      file.WriteLine()
    Next
  End Sub
#End Region

#Region "Public Methods"
  Public Function GO() As String
    Dim FileName As String = ""
    Dim file As StreamWriter

    ' Overwrites any existing file and writes UTF-16 text.
    file = New StreamWriter(tmpDir & Me._udoName & ".cs", False, System.Text.Encoding.Unicode)

    Dim fw As StreamWriter = file
    Try
    fw.WriteLine("using System;")
    fw.WriteLine("using System.Collections.Generic;")
    fw.WriteLine("using System.Linq;")
    fw.WriteLine("using System.Text;")
    fw.WriteLine()
    fw.WriteLine("namespace " & Me.NameSpace)
    fw.WriteLine("{")
    ' generate udo code.
    fw.WriteLine(" public class " & _udoName)
    fw.WriteLine("{")
    fw.WriteLine("#region propertys ")

    fw.WriteLine(My.Resources.B1Object_Document)
    fw.WriteLine()
    generatorObject(Me.tableName, file)

    fw.WriteLine(" #endregion")
    fw.WriteLine("}")

    fw.WriteLine("}")

    fw = Nothing
    Finally
    file.Close()
    End Try

    FileName = tmpDir & Me._udoName & ".cs"
    Return FileName
  End Function
#End Region
End Class
