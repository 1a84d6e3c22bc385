Namespace B1Printer

    ''' <summary>
    ''' Holds the form UID and browse-by value handed over through IB1PrintInfo, and can also serve
    ''' as an add-on event parameter because it implements AddonEventParameter.
    ''' </summary>
    Public Class B1PrintInfo
        Implements IB1PrintInfo, B1AddonBase.AddonEventParameter

#Region "def"

        ''' <summary>
        ''' Backing value for FormUID, set and read without checks, so it stays Nothing until
        ''' assigned.
        ''' </summary>
        Private _FormUID As String

        Private _FormBrowseBy As String
#End Region


#Region "Public Property"

        Public Property FormBrowseBy() As String Implements IB1PrintInfo.FormBrowseBy
            Get
                Return _FormBrowseBy
            End Get
            Set(ByVal value As String)
                _FormBrowseBy = value
            End Set
        End Property

        Public Property FormUID() As String Implements IB1PrintInfo.FormUID
            Get
                Return _FormUID
            End Get

            Set(ByVal value As String)
                _FormUID = value
            End Set
        End Property
#End Region


#Region "Public Method"
        Public Function Print() As Boolean

        End Function
#End Region


    End Class

End Namespace
