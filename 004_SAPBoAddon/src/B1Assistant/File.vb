' Reads and writes settings kept in SAPBoAddonConfig.xml beside the executable, and opens other
' files as streams. On first use ReadConfigNode creates the file with empty Server, Database,
' Username, Password and SBOConnectionStrings entries, then returns the "value" attribute of the
' node its XPath selects. WriteConfigNode overwrites that attribute and saves, but the file must
' already exist, so on a fresh install ReadConfigNode has to run first. Both take node paths from
' the document root, e.g. "configuration/connectionStrings/Server".
Imports System.Xml
Imports System.IO
Namespace B1Assistant
Public Class File

    ''' <summary>
    ''' Returns Nothing when the file is missing; otherwise returns an open stream, which the caller
    ''' must close because nothing here disposes it.
    ''' </summary>
    Public Shared Function GetFileStream(ByVal FileName As String) As Stream
        If System.IO.File.Exists(FileName) Then
            Dim myStream As FileStream
            myStream = New FileStream(FileName, FileMode.Open)
            Return myStream
        End If
        Return Nothing
    End Function


    Public Shared Function ReadConfigNode(ByVal NodeName As String) As String
        Dim Path As String = Application.StartupPath + "\SAPBoAddonConfig.xml"
        Try

            Dim xmlDoc As New XmlDocument
            ' The default skeleton is written only when the file is absent, so values already
            ' stored are never reset.
            If System.IO.File.Exists(Path) = False Then
                Dim node As XmlNode, element As XmlElement
                node = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
                xmlDoc.AppendChild(node)
                element = xmlDoc.CreateElement("configuration")
                xmlDoc.AppendChild(element)

                element = xmlDoc.CreateElement("appSettings")
                xmlDoc.SelectSingleNode("configuration").AppendChild(element)

                element = xmlDoc.CreateElement("SBOConnectionStrings")
                element.SetAttribute("value", "")
                xmlDoc.SelectSingleNode("configuration/appSettings").AppendChild(element)


                element = xmlDoc.CreateElement("connectionStrings")
                xmlDoc.SelectSingleNode("configuration").AppendChild(element)


                element = xmlDoc.CreateElement("Server")
                element.SetAttribute("value", "")
                xmlDoc.SelectSingleNode("configuration/connectionStrings").AppendChild(element)

                element = xmlDoc.CreateElement("Database")
                element.SetAttribute("value", "")
                xmlDoc.SelectSingleNode("configuration/connectionStrings").AppendChild(element)


                element = xmlDoc.CreateElement("Username")
                element.SetAttribute("value", "")
                xmlDoc.SelectSingleNode("configuration/connectionStrings").AppendChild(element)

                element = xmlDoc.CreateElement("Password")
                element.SetAttribute("value", "")
                xmlDoc.SelectSingleNode("configuration/connectionStrings").AppendChild(element)
                xmlDoc.Save(Path)
            End If
            xmlDoc.Load(Path)
            ' An empty value is rejected for every node except one named Password, so a blank
            ' password passes while a blank Server throws. A path matching no node makes
            ' SelectSingleNode return Nothing, which raises a NullReferenceException.
            If (xmlDoc.SelectSingleNode(NodeName).Name.ToUpper <> "Password".ToUpper) _
               And ((String.IsNullOrEmpty(xmlDoc.SelectSingleNode(NodeName).OuterXml) = True) _
               Or (String.IsNullOrEmpty(xmlDoc.SelectSingleNode(NodeName).Attributes("value").Value) = True)) Then
                Throw New Exception("配置文件为空，请与管理员联系！")
            End If

            ReadConfigNode = xmlDoc.SelectSingleNode(NodeName).Attributes("value").Value
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Shared Sub WriteConfigNode(ByVal NodeName As String, ByVal Value As String)
        Dim Path As String = Application.StartupPath + "\SAPBoAddonConfig.xml"
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(Path)
            Dim xls As XmlNode = xmlDoc.SelectSingleNode(NodeName)
            ' Fails if the node or its value attribute is missing, because no node or attribute is
            ' created here.
            xls.Attributes("value").Value = Value

            xmlDoc.Save(Path)
        Catch ex As Exception

            Throw ex
        End Try

    End Sub

End Class
End Namespace
