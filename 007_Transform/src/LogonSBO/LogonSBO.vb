' Manages one SAPbobsCOM Company connection for SAP Business One. It connects either directly
' through the DI API, using the settings in a DILogonInf, or through the UI API, by borrowing the
' login context of a running client. Both connect paths disconnect and replace the held Company
' instance, so a reference taken earlier from the Company property no longer refers to the held
' one. GetCompanyList needs only server credentials and records failures in LastErrorCode and
' LastErrorMessage instead of throwing, while the connect methods rethrow exceptions. DILogonInf
' is a plain holder for the settings.
Imports SAPbobsCOM
Imports SAPbouiCOM

Namespace LogonSBO
    Public Class LogonSBO

#Region "Private fields"
        ''' <summary>
        ''' Created up front so that GetCompanyList can work before any connect call has run.
        ''' </summary>
        Private _Company As SAPbobsCOM.Company = New SAPbobsCOM.CompanyClass
        Private _LogonInf As New DILogonInf
        Private _SBOApp As SAPbouiCOM.Application

        ''' <summary>
        ''' Replaced by a fresh collection on every GetCompanyList call.
        ''' </summary>
        Private _CompanyList As New Collection
        Private _ErrCode As Integer
        Private _ErrMsg As String

#End Region

#Region "   Public properties"
        Public ReadOnly Property LastErrorCode() As Integer
            Get
                Return _ErrCode
            End Get
        End Property

        Public ReadOnly Property LastErrorMessage() As String
            Get
                Return _ErrMsg
            End Get
        End Property

#End Region

#Region "   Public methods"
        Public ReadOnly Property CompanyList() As Collection
            Get
                Return _CompanyList
            End Get
        End Property

        ''' <summary>
        ''' Sets only server-level credentials, without connecting, and copies the first column of
        ''' each returned row into CompanyList. Returns 0 on success. On a DI API failure it returns
        ''' that error code and stores its description; if something throws, it returns -99 with the
        ''' exception message prefixed.
        ''' </summary>
        Public Function GetCompanyList() As Integer
            Dim oRecordList As Recordset
            Try
                _Company.DbServerType = _LogonInf.DBServerType
                _Company.Server = _LogonInf.DBServer
                _Company.DbUserName = _LogonInf.DBuser
                _Company.DbPassword = _LogonInf.DBPassword
                _Company.UseTrusted = _LogonInf.UseTrusted
                oRecordList = _Company.GetCompanyList
                ' Reset before the error check, so a failed call leaves CompanyList empty rather
                ' than holding the previous result.
                _CompanyList = New Collection
                _ErrCode = _Company.GetLastErrorCode
                If _ErrCode <> 0 Then
                    _ErrMsg = _Company.GetLastErrorDescription
                    ' Skips the row loop and returns the nonzero DI API code.
                    GoTo FuncExit
                End If
                While Not oRecordList.EoF
                    Me._CompanyList.Add(oRecordList.Fields.Item(0).Value)
                    oRecordList.MoveNext()
                End While
                _ErrCode = 0
FuncExit:
                oRecordList = Nothing
                Return _ErrCode
            Catch ex As Exception
                ' -99 marks a thrown exception, as distinct from a code reported by the DI API.
                _ErrCode = -99
                _ErrMsg = "Weizhi" & ": " & ex.Message
                Return _ErrCode
            End Try
        End Function

        Public Property LogOnInf() As DILogonInf
            Get
                Return _LogonInf
            End Get
            Set(ByVal value As DILogonInf)
                _LogonInf = value
            End Set
        End Property

#End Region

#Region "   Connection methods"
        '''<summary>Connect to SBO Via DI-API.</summary>
        Public Function ConnectUseDI() As Boolean
            ' Disconnects the current company and builds a new instance, so no setting from a
            ' previous connection carries over. A nonzero Connect result becomes an exception
            ' carrying the DI API's error description. Every failure reaches the caller as a plain
            ' Exception with only the message.
            Try
                DisConnect()
                _Company = New SAPbobsCOM.CompanyClass
                _Company.Server = _LogonInf.DBServer
                _Company.DbUserName = _LogonInf.DBuser
                _Company.DbPassword = _LogonInf.DBPassword
                _Company.CompanyDB = _LogonInf.CompanyDB
                _Company.UserName = _LogonInf.SBOUser
                _Company.Password = _LogonInf.SBOPassword
                _Company.LicenseServer = _LogonInf.LicenseServer
                _Company.UseTrusted = _LogonInf.UseTrusted
                _Company.DbServerType = _LogonInf.DBServerType
                If _Company.Connect <> 0 Then
                    ConnectUseDI = False
                    Throw New Exception(_Company.GetLastErrorDescription)
                End If
                Return _Company.Connected
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        '''<summary>Connect to SBO via UI-API.</summary>
        Public Function ConnectUseUI() As Boolean

            ' Attaches to the running client first, because the login context is read from its
            ' company. Context or Connect failures return False, while exceptions are rethrown
            ' with only their message.
            Try
                Call SetApplication()
                If SetConnectionContext() <> 0 Then Return False
                If _Company.Connect <> 0 Then Return False
                Return _Company.Connected
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        '''<summary>Disconnect current company.</summary>
        Private Sub DisConnect()
            Try
                ' Disconnects only an instance that is already connected, so calling it before any
                ' connection does nothing.
                If _Company.Connected Then _Company.Disconnect()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        '''<summary>Get SBO Application for Current Company.</summary>
        Private Sub SetApplication()
            Dim SboGuiApi As New SboGuiApiClass
            Dim sConnectionString As String

            sConnectionString = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056"
            Try
                ' Connects to the running client with the fixed connection string and keeps the
                ' application that GetApplication returns.
                SboGuiApi.Connect(sConnectionString)
                _SBOApp = SboGuiApi.GetApplication(0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        '''<summary>Set connectoin context</summary>
        Private Function SetConnectionContext() As Long
            Dim sCookie As String
            Dim sConnectionContext As String
            ' Drops the old connection before the held instance is replaced.
            DisConnect()
            _Company = New SAPbobsCOM.CompanyClass
            ' The cookie must come from the same fresh instance that later receives the login
            ' context. SetSboLoginContext must run before Connect, and ConnectUseUI treats any
            ' nonzero return as failure.
            sCookie = _Company.GetContextCookie
            sConnectionContext = _SBOApp.Company.GetConnectionContext(sCookie)
            If _Company.Connected Then _Company.Disconnect()
            Return _Company.SetSboLoginContext(sConnectionContext)
        End Function

#End Region

#Region "   Propertes of company."
        ''' <summary>
        ''' Reads from whichever instance is currently held, so it reflects the last connect call or
        ''' Company assignment.
        ''' </summary>
        Public ReadOnly Property CompanyName() As String
            Get
                Return _Company.CompanyName
            End Get
        End Property

        ''' <summary>
        ''' Assigning replaces the held instance, and a later connect call replaces it again.
        ''' </summary>
        Public Property Company() As SAPbobsCOM.Company
            Get
                Return _Company
            End Get
            Set(ByVal value As SAPbobsCOM.Company)
                _Company = value
            End Set
        End Property

#End Region

#Region "   Common Methods"
        ''' <summary>
        ''' Copies the connection settings back from the held company into _LogonInf, the reverse of
        ''' ConnectUseDI. UseTrusted and Language are not copied.
        ''' </summary>
        Private Sub SetLogonInf()
            _LogonInf.DBServer = _Company.Server
            _LogonInf.DBuser = _Company.DbUserName
            _LogonInf.DBPassword = _Company.DbPassword
            _LogonInf.CompanyDB = _Company.CompanyDB
            _LogonInf.SBOUser = _Company.UserName
            _LogonInf.SBOPassword = _Company.Password
            _LogonInf.LicenseServer = _Company.LicenseServer
            _LogonInf.DBServerType = _Company.DbServerType
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Settings read by ConnectUseDI and GetCompanyList. GetCompanyList uses only the server, the
    ''' database credentials, the trust flag and the server type.
    ''' </summary>
    Public Class DILogonInf
        Private _DBServer As String
        Private _DBPassword As String
        Private _DBUser As String
        Private _CompanyDB As String
        ''' <summary>
        ''' Passed through to the company's UseTrusted in both GetCompanyList and ConnectUseDI.
        ''' </summary>
        Private _UseTrusted As Boolean
        Private _SBOUser As String
        Private _SBOPassword As String
        Private _LicenseServer As String
        Private _Language As SBOSupLanguage
        Private _DBType As SBODateServerType

        Public Property Language() As SBOSupLanguage
            Get
                Return _Language
            End Get
            Set(ByVal value As SBOSupLanguage)
                _Language = value
            End Set
        End Property

        Public Property UseTrusted() As Boolean
            Get
                Return _UseTrusted
            End Get
            Set(ByVal value As Boolean)
                _UseTrusted = value
            End Set
        End Property

        Public Property DBServer() As String
            Get
                Return _DBServer
            End Get
            Set(ByVal value As String)
                _DBServer = value
            End Set
        End Property

        Public Property DBPassword() As String
            Get
                Return _DBPassword
            End Get
            Set(ByVal value As String)
                _DBPassword = value
            End Set
        End Property

        Public Property DBuser() As String
            Get
                Return _DBUser
            End Get
            Set(ByVal value As String)
                _DBUser = value
            End Set
        End Property

        Public Property CompanyDB() As String
            Get
                Return _CompanyDB
            End Get
            Set(ByVal value As String)
                _CompanyDB = value
            End Set
        End Property

        Public Property SBOUser() As String
            Get
                Return _SBOUser
            End Get
            Set(ByVal value As String)
                _SBOUser = value
            End Set
        End Property

        Public Property SBOPassword() As String
            Get
                Return _SBOPassword
            End Get
            Set(ByVal value As String)
                _SBOPassword = value
            End Set
        End Property

        Public Property LicenseServer() As String
            Get
                Return _LicenseServer
            End Get
            Set(ByVal value As String)
                _LicenseServer = value
            End Set
        End Property

        Public Property DBServerType() As SBODateServerType
            Get
                Return _DBType
            End Get
            Set(ByVal value As SBODateServerType)
                _DBType = value
            End Set
        End Property
    End Class
End Namespace
