' Places an ActiveX control on a form over an existing placeholder item. It copies the
' placeholder's position, size, panes, link target and form-mode setting, then sets the control's
' class ID. AddActiveX_Item hides the placeholder and returns the ActiveX item interface.
' AddActiveX_Object leaves the placeholder visible and returns the hosted control object. The
' shared constructor runs before first use and throws unless B1Connections already holds both the
' UI application and the company objects.
Imports SAPbouiCOM
Namespace B1Assistant
    Public Class ActiveX
        Public Shared SBOApp As Application
        Public Shared SBOCompany As SAPbobsCOM.Company

        Public Shared Function AddActiveX_Item(ByVal uidActiveX As String, ByVal ClassID As String, ByVal oform As SAPbouiCOM.Form, ByVal uidRectangle As String) As SAPbouiCOM.ActiveX
            Try
                Dim oitem As SAPbouiCOM.Item
                Dim objActiveX As SAPbouiCOM.ActiveX

                Dim ritm As SAPbouiCOM.Item
                ' uidRectangle must name an existing item on the form. Its geometry, panes and
                ' LinkTo are copied so the new control covers the same area and shows on the same
                ' panes.
                ritm = oform.Items.Item(uidRectangle)
                ' The placeholder is hidden so only the new control shows in that area.
                ritm.Visible = False
                ' uidActiveX becomes the new item's UID on this form, so it must not already be
                ' used there.
                oitem = oform.Items.Add(uidActiveX, SAPbouiCOM.BoFormItemTypes.it_ACTIVE_X)
                oitem.Top = ritm.Top
                oitem.Left = ritm.Left
                oitem.Width = ritm.Width
                oitem.Height = ritm.Height
                oitem.FromPane = ritm.FromPane
                oitem.ToPane = ritm.ToPane
                oitem.LinkTo = ritm.LinkTo
                oitem.AffectsFormMode = ritm.AffectsFormMode
                ' Specific yields the ActiveX-specific interface, and ClassID chooses which
                ' control the item hosts.
                objActiveX = oitem.Specific
                objActiveX.ClassID = ClassID
                Return objActiveX
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Shared Function AddActiveX_Object(ByVal uidActiveX As String, ByVal ClassID As String, ByVal oform As SAPbouiCOM.Form, ByVal uidRectangle As String)
            Try
                Dim oitem As SAPbouiCOM.Item
                Dim objActiveX As SAPbouiCOM.ActiveX

                Dim ritm As SAPbouiCOM.Item
                ritm = oform.Items.Item(uidRectangle)
                oitem = oform.Items.Add(uidActiveX, SAPbouiCOM.BoFormItemTypes.it_ACTIVE_X)
                oitem.Top = ritm.Top
                oitem.Left = ritm.Left
                oitem.Width = ritm.Width
                oitem.Height = ritm.Height
                oitem.FromPane = ritm.FromPane
                oitem.ToPane = ritm.ToPane
                oitem.LinkTo = ritm.LinkTo
                oitem.AffectsFormMode = ritm.AffectsFormMode
                objActiveX = oitem.Specific
                objActiveX.ClassID = ClassID
                ' No return type is declared, so the function returns Object. Here that is the
                ' hosted control itself rather than the SAPbouiCOM.ActiveX interface returned by
                ' AddActiveX_Item.
                Return objActiveX.Object
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' If either check throws, .NET reports a TypeInitializationException on first use of the
        ''' class, and the class cannot be used for the rest of the process.
        ''' </summary>
        Shared Sub New()
            If B1Connections.CreateInstance.SBOApp Is Nothing Then
                Throw New Exception("Sbo Application Object is not initialized.")
            End If
            If B1Connections.CreateInstance.SBOCompany Is Nothing Then
                Throw New Exception("Sbo Company Object is not initialized.")
            End If
            ActiveX.SBOApp = B1Connections.CreateInstance.SBOApp
            ActiveX.SBOCompany = B1Connections.CreateInstance.SBOCompany
        End Sub
    End Class

End Namespace
