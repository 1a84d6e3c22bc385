' Gives shared access to the UI application and company objects, copied once from B1Connections
' when the class is first used. It also has helpers that return the server date and time with
' separators removed and the current user's signature. The shared constructor throws if either
' object is missing, so B1Connections must be set up before any member here is touched.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace B1Assistant
    Public Class B1Application

        Public Shared SBOApp As Application
        Public Shared SBOCompany As SAPbobsCOM.Company

        Shared Sub New()
            If B1Connections.CreateInstance.SBOApp Is Nothing Then
                Throw New Exception("Sbo Application Object is not initialized.")
            End If
            If B1Connections.CreateInstance.SBOCompany Is Nothing Then
                Throw New Exception("Sbo Company Object is not initialized.")
            End If
            B1Application.SBOApp = B1Connections.CreateInstance.SBOApp
            B1Application.SBOCompany = B1Connections.CreateInstance.SBOCompany
        End Sub

        Public Shared Function GetServerDatedbds() As String
            Dim strServerDate As String
            ' Every "." is removed, so a date shown as "aa.bb.cccc" becomes "aabbcccc".
            strServerDate = B1Application.SBOApp.Company.ServerDate.Replace(".", "")
            Return strServerDate
        End Function

        Public Shared Function GetServerTimedbds() As String
            Dim strServerTime As String
            ' Every ":" is removed, so "hh:mm" becomes "hhmm".
            strServerTime = B1Application.SBOApp.Company.ServerTime.Replace(":", "")
            Return strServerTime
        End Function

        ''' <summary>
        ''' The company's UserSignature is returned converted to String.
        ''' </summary>
        Public Shared Function GetCurentUserSign() As String
            Return B1Application.SBOCompany.UserSignature()
        End Function

    End Class
End Namespace
