' Helpers for business-object keys. GetObjectKey parses a document key out of an XML string, and
' GetFormObjectKey takes a key from the caller or else from the form's browse-by item. GetAutoKey
' and AddAutoKey read and advance the counter in the ONNM table through recordset queries. Shared
' state is the application and company objects, copied from B1Connections by the shared
' constructor, which throws if either is missing. The XML helpers return Nothing on any failure,
' while the other helpers rethrow.
Imports SAPbouiCOM
Imports System.Xml


Namespace B1Assistant
    Public Class BusinessObject
        Public Shared SBOApp As Application
        Public Shared SBOCompany As SAPbobsCOM.Company
        Public Shared _DialogSetting As New WinFormDialogSetting


        Shared Sub New()
            If B1Connections.CreateInstance.SBOApp Is Nothing Then
                Throw New Exception("Sbo Application Object is not initialized.")
            End If
            If B1Connections.CreateInstance.SBOCompany Is Nothing Then
                Throw New Exception("Sbo Company Object is not initialized.")
            End If
            BusinessObject.SBOApp = B1Connections.CreateInstance.SBOApp
            BusinessObject.SBOCompany = B1Connections.CreateInstance.SBOCompany
        End Sub

        ''' <summary>
        ''' Production orders are keyed by AbsoluteEntry and every other type by DocEntry, taking
        ''' the first matching element at any depth. Several inputs end in the Catch and return
        ''' Nothing: an empty string (which throws inside the Try), malformed XML, a missing node
        ''' (Nothing.InnerText) or a non-integer value. For example,
        ''' "&lt;r&gt;&lt;DocEntry&gt;15&lt;/DocEntry&gt;&lt;/r&gt;" returns 15.
        ''' </summary>
        Public Shared Function GetObjectKey(ByVal xml As String, ByVal ObjectType As BoLinkedObject)
            Dim xmlDoc As New System.Xml.XmlDocument
            Dim xNode As XmlNode
            Try
                If xml = "" Then
                    Throw New Exception("faild not xml string.")
                End If
                xmlDoc.LoadXml(xml)
                Select Case ObjectType
                    Case BoLinkedObject.lf_ProductionOrder
                        xNode = xmlDoc.SelectSingleNode("descendant::AbsoluteEntry")
                    Case Else
                        xNode = xmlDoc.SelectSingleNode("descendant::DocEntry")
                End Select
                Return CInt(xNode.InnerText)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Always looks for DocEntry. An empty string returns Nothing before any parsing, and other
        ''' failures also return Nothing.
        ''' </summary>
        Public Shared Function GetObjectKey(ByVal xml As String)
            Dim xmlDoc As New System.Xml.XmlDocument
            Dim xNode As XmlNode

            Try

                If xml = "" Then
                    Return Nothing
                End If


                xmlDoc.LoadXml(xml)

                xNode = xmlDoc.SelectSingleNode("descendant::DocEntry")
                Return CInt(xNode.InnerText)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' An empty ObjectKey means the key is read from the Value of the item named by the form's
        ''' DataBrowser.BrowseBy; otherwise ObjectKey is returned unchanged. A Nothing ObjectKey
        ''' makes ToString throw, and that exception is rethrown. formUID must name an open form.
        ''' </summary>
        Public Shared Function GetFormObjectKey(ByVal formUID As String, ByVal ObjectType As String, ByVal ObjectKey As String)
            Try
                Dim frm As SAPbouiCOM.Form
                Dim oItem As SAPbouiCOM.Item
                Dim Value As String

                frm = SBOApp.Forms.Item(formUID)
                If ObjectKey.ToString = "" Then
                    oItem = frm.Items.Item(frm.DataBrowser.BrowseBy)
                    Value = oItem.Specific.Value

                Else
                    Value = ObjectKey
                End If
                Return Value
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Shared Function GetAutoKey(ByVal BusinessObjectType As String)
            ' The [%ObjectCode] placeholder is replaced by the object code after each single quote
            ' is doubled, so the code stays inside the quoted literal; O'X becomes 'O''X'.
            Dim QueryString As String = "Select AutoKey from [ONNM] where ObjectCode = '[%ObjectCode]'"
            Dim oRecord As SAPbobsCOM.Recordset = Nothing
            Try
                oRecord = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecord.DoQuery(Replace(QueryString, "[%ObjectCode]", Replace(BusinessObjectType, "'", "''")))
                ' Returns the raw value of the first field of the first row. The Finally block
                ' releases the COM recordset whether the query succeeds or throws.
                Return oRecord.Fields.Item(0).Value
            Catch ex As Exception
                Throw ex
            Finally
                If oRecord IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oRecord) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecord)
                End If
            End Try
        End Function

        Public Shared Sub AddAutoKey(ByVal BusinessObjectType As String, ByVal AddValue As Integer)
            ' %0 is replaced by AddValue, so AddValue 5 raises AutoKey by 5 and a negative value
            ' lowers it. The object code is quoted the same way as in GetAutoKey.
            Dim QueryString As String = "Update A Set AutoKey = AutoKey + %0 from [ONNM] A where ObjectCode = '[%ObjectCode]'"
            Dim oRecord As SAPbobsCOM.Recordset
            Try
                oRecord = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecord.DoQuery(QueryString.Replace("[%ObjectCode]", Replace(BusinessObjectType, "'", "''")).Replace("%0", AddValue))
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Pairs a field name with a sort direction, which defaults to ascending.
    ''' </summary>
    Public Class SortField
        Public SortFieldName As String
        Public SortType As saSortType = saSortType.ASC

    End Class
End Namespace
