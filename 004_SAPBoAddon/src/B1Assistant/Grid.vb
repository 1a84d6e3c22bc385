' Helpers for an SAP Business One UI add-on that read and change row selection in a grid item. The
' shared constructor copies the application and company objects from B1Connections before any
' member runs, and it throws if either object is not set yet. GridTableFindRow searches the grid's
' backing data table by a field prefix and selects the first match by clicking its row header.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace B1Assistant
    Public Class Grid
        Public Shared SBOApp As SAPbouiCOM.Application
        Public Shared SBOCompany As SAPbobsCOM.Company
        Shared Sub New()
            If B1Connections.CreateInstance.SBOApp Is Nothing Then Throw New Exception("Sbo Application Object is not initialized.")
            If B1Connections.CreateInstance.SBOCompany Is Nothing Then Throw New Exception("Sbo Company Object is not initialized.")
            SBOApp = B1Connections.CreateInstance.SBOApp
            SBOCompany = B1Connections.CreateInstance.SBOCompany
        End Sub
        ''' <summary>
        ''' Returns the first selected index found while scanning 0 to Rows.Count - 1. Returns -1 when
        ''' itm is not a grid or no row is selected.
        ''' </summary>
        Public Shared Function GetGridSelectedRow(ByVal itm As Object) As Int64
            Dim ogrid As SAPbouiCOM.Grid
            Try
                ' TypeName gives the COM interface name, so only an object that reports itself as
                ' IGrid is scanned.
                If TypeName(itm) = "IGrid" Then
                    ogrid = itm
                    For i As Integer = 0 To ogrid.Rows.Count - 1
                        If ogrid.Rows.IsSelected(i) Then
                            Return i
                        End If
                    Next
                End If
                Return -1
            Catch ex As Exception
                Throw New Exception("can not find selected row index." + ex.Message)
            End Try
        End Function
        Public Shared Sub GridTableFindRow(ByVal FormUID As String, ByVal oGridID As String, ByVal DataTables As String, ByVal FieldName As String, ByVal FieldValue As String)
            Try
                Dim dt As SAPbouiCOM.DataTable
                Dim oForm As SAPbouiCOM.Form
                oForm = SBOApp.Forms.Item(FormUID)
                Dim ogrid As SAPbouiCOM.Grid
                ogrid = oForm.Items.Item(oGridID).Specific
                dt = oForm.DataSources.DataTables.Item(DataTables)
                If FieldValue = "" Then
                    ogrid.Rows.SelectedRows.Clear()
                    Exit Sub
                End If
                ' The appended asterisk turns the value into a Like prefix pattern, and both sides
                ' are lower-cased. For example, searching "ab" over rows "xab" and "Abc" selects
                ' "Abc". The characters ?, # and [ in the value still act as pattern characters.
                FieldValue += "*"
                ogrid.Rows.SelectedRows.Clear()
                For i As Integer = 0 To dt.Rows.Count - 1
                    If dt.GetValue(FieldName, i).ToString.Trim().ToLower Like FieldValue.ToLower Then
                        ' The table row index i is also used as the grid row. Clicking the row
                        ' header selects that row as a user click would.
                        ogrid.Columns.Item("RowsHeader").Click(i, False, 0)
                        Exit Sub
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try


        End Sub
    End Class
End Namespace
