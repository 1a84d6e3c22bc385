''' <summary>
''' 用户通过界面选择连接
''' </summary>
''' <remarks></remarks>
Public Class B1DbConnection


#Region "变量"

#Region "私有变量"

    ''' <summary>
    ''' sbo连接信息
    ''' </summary>
    ''' <remarks></remarks>
    Dim SBOCompany As SAPbobsCOM.Company
    ''' <summary>
    ''' sbo应用程序信息
    ''' </summary>
    ''' <remarks></remarks>
    Dim SBOApp As SAPbouiCOM.Application

#End Region

#Region "公共变量"

    ''' <summary>
    ''' 连接密码
    ''' </summary>
    ''' <remarks></remarks>
    Private _PassWord As String = ""
    ''' <summary>
    ''' 用户名
    ''' </summary>
    ''' <remarks></remarks>
    Private _UserID As String
    ''' <summary>
    ''' 服务器
    ''' </summary>
    ''' <remarks></remarks>
    Private _DataSource As String
    ''' <summary>
    ''' 获取当前应用程序的名称
    ''' </summary>
    ''' <remarks></remarks>
    Private _ApplicationName As String
    ''' <summary>
    ''' 数据库名称
    ''' </summary>
    ''' <remarks></remarks>
    Private _DbName As String

    '添加oledb提供程序 provider
    ''' <summary>
    ''' 数据库提供程序，默认为SQLOLEDB.1
    ''' </summary>
    ''' <remarks></remarks>
    Private _Provider As String

#End Region

#End Region


    ''' <summary>
    ''' Database, user and server come from the current company. The password is not read from
    ''' it and stays empty until set. ApplicationName is the running Windows Forms product name.
    ''' </summary>
    Sub New()
        SBOCompany = B1Addon.b.SBOCompany
        SBOApp = B1Addon.b.SBOApp

        _DbName = SBOCompany.CompanyDB()
        _UserID = SBOCompany.DbUserName
        _DataSource = SBOCompany.Server

        _ApplicationName = System.Windows.Forms.Application.ProductName

        ' The default provider is the SQL Server OLE DB provider. It can be replaced through
        ' Provider before ConnectionString is read.
        _Provider = "SQLOLEDB.1"
    End Sub

#Region "属性"

    ''' <summary>
    ''' 获取数据库名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DBName() As String
        Get
            Return _DbName
        End Get
        Set(ByVal value As String)
            _DbName = value
        End Set
    End Property

    ''' <summary>
    ''' 获取对应的数据提供程序，默认为sqloledb.1
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Provider() As String
        Get
            Return _Provider
        End Get
        Set(ByVal value As String)
            _Provider = value
        End Set
    End Property

    ''' <summary>
    ''' 获取数据库密码
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PassWord() As String
        Get
            Return _PassWord
        End Get
        Set(ByVal value As String)
            _PassWord = value
        End Set
    End Property

    ''' <summary>
    ''' 获取用户名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property


    ''' <summary>
    ''' 服务器名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ServerName() As String
        Get
            Return _DataSource
        End Get
        Set(ByVal value As String)
            _DataSource = value
        End Set
    End Property


    ''' <summary>
    ''' 获取应用程序名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApplicationName() As String
        Get
            Return _ApplicationName
        End Get
    End Property


#End Region

    ''' <summary>
    ''' 连接字符串
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ConnectionString() As String
        Get
            ' Values are joined as they are, without quoting, so none may contain a semicolon.
            ' Example: "Provider=SQLOLEDB.1;User ID=u;Initial Catalog=DB1;Data
            ' Source=srv;Persist Security Info=True;Application Name=App".
            Dim CnStr As String = "Provider=" & Provider & ";"
            CnStr += "User ID=" & UserID & ";"

            ' An empty password leaves out the Password pair entirely.
            If Me.PassWord <> "" Then
                CnStr += "Password=" & PassWord & ";"
            End If

            CnStr += "Initial Catalog=" & DBName & ";"
            CnStr += "Data Source=" & ServerName & ";"

            CnStr += "Persist Security Info=True;"
            ' The last pair has no trailing semicolon.
            CnStr += "Application Name=" & ApplicationName

            Return CnStr
        End Get
    End Property

End Class
