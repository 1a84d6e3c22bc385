''' <summary>
''' The add-on program. Its first argument is the client's connection string.
''' </summary>
Public Module Program
    Public Sub Main()
        Dim addon As New FreightForwarderAddon
    End Sub

    Private Class FreightForwarderAddon
        Inherits BoAddon.BoAddonBase

        ''' <summary>
        ''' The code's own company sign: the add-on runs unlicensed.
        ''' </summary>
        Protected Overrides ReadOnly Property addOnIdentifier As String
            Get
                Return "SYTATRA"
            End Get
        End Property

        Protected Overrides ReadOnly Property ConnectionType As B1Connections.ConnectionType
            Get
                Return B1Connections.ConnectionType.SingleSignOn
            End Get
        End Property
    End Class
End Module
