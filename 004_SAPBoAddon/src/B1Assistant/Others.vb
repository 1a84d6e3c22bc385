' Writes a text file of VB constant declarations, one for each menu of the running client that has
' a usable ID and caption. The menu tree comes in as XML from Menus.GetAsXML. Each Menu element is
' read, and its caption is cut down to an identifier that becomes the constant's name.
Imports System.Xml
Imports System.IO


Namespace B1Assistant
Public Class Others

    Shared Sub GetB1ApplicationMenusConstString(ByVal Path As String)
        Dim xmlDoc As New XmlDocument
        Try
            Dim writer As New StreamWriter(Path)

            xmlDoc.LoadXml(B1Addon.b.SBOApp.Menus.GetAsXML())
            Dim nl As XmlNodeList
            nl = xmlDoc.GetElementsByTagName("Menu")


            Dim Menu As XmlNode
            Dim UID As String
            Dim name As String


            For Each Menu In nl
                UID = Menu.Attributes("UniqueID").Value
                name = Menu.Attributes("String").Value

                ' Spaces and dashes become underscores and the other listed signs are dropped, so
                ' "Goods Issue (Stock)" becomes Goods_Issue_Stock.
                name = name.Replace(" ", "_").Replace("&", "").Replace(".", "").Replace("-", "_").Replace(":", "").Replace("/", "").Replace("(", "").Replace(")", "").Replace(",", "").Replace("'", "").Replace("+", "").Replace("?", "")

                ' A menu whose ID is "0" or empty is skipped, and so is a menu whose caption is
                ' empty after stripping.
                If UID <> "0" And UID <> "" And name <> "" Then
                    With writer
                        .WriteLine("''' <summary>")
                        .WriteLine("''' UID=" + UID)
                        .WriteLine("''' </summary>")
                        .WriteLine("''' <remarks></remarks>")
                        ' %0 takes the menu ID and %1 the cleaned caption, for example Public
                        ' Const sys_Goods_Issue_Stock = "<ID>".
                        .WriteLine(" Public Const sys_%1 = ""%0""".Replace("%0", UID).Replace("%1", name))
                        .WriteLine()
                    End With

                End If

            Next

            writer.Close()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub
End Class
End Namespace
