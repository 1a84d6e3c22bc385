''' <summary>
''' The add-on's connection: attaches to the running client through SboGuiApi and takes the
''' company through the client's login context.
''' </summary>
Public Class B1Connections
    Public Enum ConnectionType
        SingleSignOn
    End Enum

    Private Shared _Instance As B1Connections
    Public SBOApp As SAPbouiCOM.Application
    Public SBOCompany As SAPbobsCOM.Company
    Public connStr As String
    Public addOnIdentifierStr As String

    Public Shared Function CreateInstance() As B1Connections
        If _Instance Is Nothing Then _Instance = New B1Connections
        Return _Instance
    End Function

    ''' <summary>
    ''' Returns 0 when the company is connected, else the company's error code.
    ''' </summary>
    Public Function Init(ByVal connStr As String, ByVal addOnIdStr As String, ByVal cnxType As ConnectionType) As Integer
        Me.connStr = connStr
        addOnIdentifierStr = addOnIdStr
        Dim guiApi As New SAPbouiCOM.SboGuiApi
        guiApi.Connect(connStr)
        SBOApp = guiApi.GetApplication()
        SBOCompany = New SAPbobsCOM.Company
        Dim ret As Integer = SBOCompany.SetSboLoginContext(SBOApp.Company.GetConnectionContext(SBOCompany.GetContextCookie))
        If ret <> 0 Then Return ret
        Return SBOCompany.Connect()
    End Function
End Class

''' <summary>
''' Addon is the add-on's one B1Addon.
''' </summary>
Public Module AddonInstance
    Public ReadOnly Property Addon As B1Addon
        Get
            Return B1Addon.b
        End Get
    End Property
End Module
