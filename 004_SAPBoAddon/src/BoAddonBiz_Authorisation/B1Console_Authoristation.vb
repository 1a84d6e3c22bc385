' Hooks the authorisation module into the business console. It creates the authorisation form, the
' target form and the menus, and it starts the authorisation server. It also checks that the two
' authorisation user tables exist. The outcome of that check is kept in the shared CanUse flag.
' FormAuthorisation reads CanUse before it queries any authorisation rows, so CanUse stays False
' until CheckEnvironment succeeds. While it is False, every form lookup falls back to full access.
Namespace BoAddonBiz_Authorisation
    Public Class B1Console_Authoristation
        Inherits B1BusinessConsole

        ''' <summary>
        ''' Shared by every instance. CheckEnvironment is the only code that writes it.
        ''' </summary>
        Private Shared _CanUse As Boolean = False

        Public Sub New()
            MyBase.New()
        End Sub

        Public Shared ReadOnly Property CanUse As Boolean
            Get
                Return _CanUse
            End Get
        End Property

        Protected Overrides Sub RegisterForms()
            Dim authorisationForm As B1Form_AU_Authorisation
            Dim targetForm As New B1Form_AU_TARGET()
            authorisationForm = New B1Form_AU_Authorisation()
        End Sub

        Protected Overrides Sub RegisterMenus()
            Dim menus As New B1Menus_Authorisations()
        End Sub

        ''' <summary>
        ''' Returns False and clears CanUse when either table is missing from OUTB or the query
        ''' throws. A thrown error is shown in the status bar. The tables are checked in order, so only the
        ''' first missing one is reported.
        ''' </summary>
        Public Overrides Function CheckEnvironment() As Boolean
            ' %0 is replaced by each table name in turn. OUTB lists the user tables by name
            ' without the '@' prefix that the forms use when they refer to the same tables.
            Dim sql As String = "SELECT *  FROM OUTB T0 Where T0.TableName = '%0'"
            Try
                Dim rs As SAPbobsCOM.Recordset = B1Addon.b.SBOAddOn.GetRecordset()
                rs.DoQuery(sql.Replace("%0", "PELVIVIO_AU_TARGET"))
                If rs.RecordCount = 0 Then
                    Dim msg As String = "Not found table [%0]. ".Replace("%0", "PELVIVIO_AU_TARGET")
                    B1Addon.b.SBOAddOn.StatusBarMessage("Authorisation can not be started." & msg, SAPbouiCOM.BoStatusBarMessageType.smt_Warning, SAPbouiCOM.BoMessageTime.bmt_Short)
                    _CanUse = False
                    Return False
                End If

                ' The same Recordset is reused, so this query replaces the result of the first
                ' check.
                rs.DoQuery(sql.Replace("%0", "PELVIVIO_AU_AUTHORISE"))
                If rs.RecordCount = 0 Then
                    Dim msg As String = "Not found table [%0]. ".Replace("%0", "PELVIVIO_AU_AUTHORISE")
                    B1Addon.b.SBOAddOn.StatusBarMessage("Authorisation can not be started." & msg, SAPbouiCOM.BoStatusBarMessageType.smt_Warning, SAPbouiCOM.BoMessageTime.bmt_Short)
                    _CanUse = False
                    Return False
                End If

                ' Control reaches here only when both lookups returned at least one row.
                _CanUse = True
                Return True
            Catch ex As Exception
                B1Addon.b.SBOAddOn.StatusBarMessage("Authorisation can not be started. " & ex.Message, SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoMessageTime.bmt_Short)
                _CanUse = False
                Return False
            End Try

        End Function

        Protected Overrides Sub RegisterOthers()
            ' Runs the server's shared CreateInstance as part of the console's registration
            ' sequence.
            Call B1AuthorisationServer.CreateInstance()
        End Sub

    End Class
End Namespace
