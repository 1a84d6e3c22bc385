' Caches, for each form type, the current user's authorisation read from the AUTHORISE table. This
' is one form-level value, taken from rows of type "3-F", plus lists of item ids grouped by value,
' taken from the U_SubTarget of rows of type "4-I". getFormAuthorisation creates and stores an
' entry on the first request for a form type. Later calls for the same type return the cached
' object without querying again. When CanUse is False, the form value is ALL and the three item
' arrays are left as Nothing.
Namespace BoAddonBiz_Authorisation

    Public Class FormAuthorisation
        Private _FormType As String
        Private _FormAuth As auAuthorisationType
        Private _AuthNoneItem() As String
        Private _AuthReadItem() As String
        Private _AuthALLItem() As String

        ''' <summary>
        ''' Shared cache keyed by form type and filled only through getFormAuthorisation.
        ''' </summary>
        Public Shared List As New Dictionary(Of String, FormAuthorisation)

        Public Sub New(ByVal rFormType As String)
            _FormType = rFormType
            Call GetFormAuthorisations()
            Call GetItemAuthorisations()
        End Sub

        Public Shared Function getFormAuthorisation(ByVal FormType As String) As FormAuthorisation
            If List.ContainsKey(FormType) Then
                Return List(FormType)
            Else
                List.Add(FormType, New FormAuthorisation(FormType))
                Return List(FormType)
            End If

        End Function

        Private Sub GetFormAuthorisations()
            ' Lines are selected by DocEntry, which holds the user's signature as written by the
            ' authorisation form. Single quotes in the form type are doubled before it is placed
            ' inside the quoted literal.
            Dim sql As String = "SELECT T0.[U_AuthValue] FROM [dbo].[@PELVIVIO_AU_AUTHORISE]  T0 WHERE T0.[DocEntry] = %UserSign and T0.[U_Target] = '%Target' and T0.[U_Type] = '3-F'"
            Dim rs As SAPbobsCOM.Recordset
            Try
                If B1Console_Authoristation.CanUse Then
                    rs = B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    Dim UserSignature As String = B1Addon.b.SBOCompany.UserSignature
                    rs.DoQuery(sql.Replace("%UserSign", UserSignature).Replace("%Target", If(_FormType, "").Replace("'", "''")))
                    ' Only the first row is read. With no row, the form is fully allowed. A value
                    ' other than A, R or N leaves _FormAuth at its default.
                    If rs.RecordCount > 0 Then
                        If rs.Fields.Item(0).Value = "A" Then
                            _FormAuth = auAuthorisationType.ALL
                        ElseIf rs.Fields.Item(0).Value = "R" Then
                            _FormAuth = auAuthorisationType.READ
                        ElseIf rs.Fields.Item(0).Value = "N" Then
                            _FormAuth = auAuthorisationType.NONE
                        End If
                    Else
                        ' A form with no form-level line is treated as fully allowed.
                        _FormAuth = auAuthorisationType.ALL
                    End If
                Else
                    _FormAuth = auAuthorisationType.ALL
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message & "by Apply_Authorisations.")
            End Try

        End Sub

        Private Sub GetItemAuthorisations()
            Dim sql As String = "SELECT T0.[U_SubTarget], T0.[U_AuthValue] FROM [dbo].[@PELVIVIO_AU_AUTHORISE]  T0 WHERE T0.[DocEntry] = %UserSign and T0.[U_Target] = '%Target' and T0.[U_Type] = '4-I'"
            Dim List_A As New List(Of String)
            Dim List_N As New List(Of String)
            Dim List_R As New List(Of String)
            Dim rs As SAPbobsCOM.Recordset
            Try
                If B1Console_Authoristation.CanUse Then
                    Dim UserSignature As String = B1Addon.b.SBOCompany.UserSignature
                    rs = B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rs.DoQuery(sql.Replace("%Target", If(_FormType, "").Replace("'", "''")).Replace("%UserSign", UserSignature))

                    If rs.RecordCount > 0 Then

                        ' Rows are sorted into three lists by U_AuthValue. Rows with any other
                        ' value are ignored.
                        While rs.EoF = False
                            If rs.Fields.Item(1).Value = "N" Then
                                List_N.Add(rs.Fields.Item(0).Value.ToString)
                            ElseIf rs.Fields.Item(1).Value = "R" Then
                                List_R.Add(rs.Fields.Item(0).Value.ToString)
                            ElseIf rs.Fields.Item(1).Value = "A" Then
                                List_A.Add(rs.Fields.Item(0).Value.ToString)
                            End If

                            rs.MoveNext()
                        End While
                    End If

                    ' An empty result yields empty arrays. The arrays are assigned only when
                    ' CanUse is True; otherwise the properties below return Nothing.
                    _AuthALLItem = List_A.ToArray
                    _AuthNoneItem = List_N.ToArray
                    _AuthReadItem = List_R.ToArray
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message & "by Apply_Authorisations.")
            End Try
        End Sub

        ReadOnly Property FormType As String
            Get
                Return _FormType
            End Get
        End Property

        ReadOnly Property FormAuthorisationType As auAuthorisationType
            Get
                Return _FormAuth
            End Get
        End Property

        ReadOnly Property ItemAuthorisation_None() As String()
            Get
                Return _AuthNoneItem
            End Get
        End Property

        ReadOnly Property ItemAuthorisation_ALL() As String()
            Get
                Return _AuthALLItem
            End Get
        End Property
        ReadOnly Property ItemAuthorisation_ReadOnly() As String()
            Get
                Return _AuthReadItem
            End Get
        End Property

    End Class
End Namespace
