#Region "B1FormSetting"
'目的:負責設定表單的設定值
'1.設定表單啟動程序當時會使用
'2.設定表單的資源所在,設定表單資源所在命名空間與檔名,會使用xmldocument的方式載入表單檔
'3.設定表單登入權限的itemuid命名
'4.點選確定與取消按鈕的itemuid命名

#Region "註解"
'1.表單xmldocument使用情況
'依據在動態generate表單時,表單設定檔存放的位置,一般會有兩種方式
'第一種方式
'EX:通過fileoutstream將表單內容寫至disk中,再以讀取disk表單檔的方式進行generate作業
'第二種方式
'透過直接使用<自行生成xmlDocument>方式
#End Region
Public Class B1FormSetting
    ''' <summary>
    ''' The defaults are the item UIDs SAP Business One gives a form's standard OK and Cancel
    ''' buttons; set these when a form uses other UIDs.
    ''' </summary>
    Private _ButtonOK As String = "1"
    Private _ButtonCancel As String = "2"
    Private _mtxSetting As MatrixSettings = New MatrixSettings
    Private _AutoGetNextNumber As Boolean = True
    Private _FormModeSetting As New FormModeSetting
    Private _FormFileResource As Boolean = False
    Private _MyNamespace As String
    Private _AuthForm As SAPBoAddon.BoAddonBiz_Authorisation.FormAuthorisation

    Private _ChangeFormLevelActiveItemUID As String = ""
    Private _DefaultFormLevel As Integer = 0
    Private _MaxOpenCount As Integer = -1

    ''' <summary>
    ''' Child forms are merged only when CombinationForm is True, and only during the first load of
    ''' FormXmlDocument, so entries added after that load never reach the cached document.
    ''' </summary>
    Private _ChildSettingList As List(Of B1ChildFormSetting) = New List(Of B1ChildFormSetting)()
    Private _Combination As Boolean = False

#Region "屬性"
#Region "複合型表單設定"
    Public Property OpenVisiable As Boolean = True
    Public Property ChangePaneLevelSettingsMatrixUID As Boolean = False
    Public Property DefaultFormLevel() As Integer
        Get
            Return _DefaultFormLevel
        End Get
        Set(value As Integer)
            _DefaultFormLevel = value
        End Set
    End Property

    Public ReadOnly Property B1FormSubType As Type
        Get
            Return _B1FormSubType
        End Get
    End Property
    ''' <summary>
    ''' The type passed here supplies the assembly from which GetFormResource reads the embedded
    ''' form file.
    ''' </summary>
    Public Sub New(B1FormSubType As Type, B1Form As B1Form)
        _B1FormSubType = B1FormSubType
        _B1Form = B1Form
    End Sub
    Public Property CombinationForm() As Boolean
        Get
            Return _Combination
        End Get
        Set(value As Boolean)
            _Combination = value
        End Set
    End Property
    Public ReadOnly Property ChildFormSettings() As List(Of B1ChildFormSetting)
        Get
            Return _ChildSettingList
        End Get
    End Property
#End Region

#Region "讀取來源資料流"
    ''' <summary>
    ''' Keeps only the part of MyNameSpace before its first dot and joins it to the bare stored file
    ''' name, not the folder-prefixed FormFileName: MyNameSpace "MyAddon.Forms" with file
    ''' "Order.srf" gives the resource name "MyAddon.Order.srf". MyNameSpace must be set first, and
    ''' a name with no matching resource yields Nothing.
    ''' </summary>
    Public Function GetFormResource() As IO.Stream
        Dim path As String = _MyNamespace
        path = _MyNamespace.Split(".")(0)
        Return B1FormSubType.Assembly.GetManifestResourceStream(path & "." & _FormFileName)
    End Function
#End Region

#Region "依據Addon設定檔中,在Addon設定檔設定登入權限指定的表單itemuid項目進行設置權限"
    ''' <summary>
    ''' Looked up again from the current FormType on every read, so it follows any later change to
    ''' FormType.
    ''' </summary>
    Public ReadOnly Property Authorisation() As SAPBoAddon.BoAddonBiz_Authorisation.FormAuthorisation
        Get
            Return SAPBoAddon.BoAddonBiz_Authorisation.FormAuthorisation.getFormAuthorisation(FormType)
        End Get
    End Property
#End Region

#Region "表單型態,請set同時效顏使用Form.TypeEx"
    Public Property FormType As String
        Get
            Return _FormType
        End Get
        Set(value As String)
            _FormType = value
        End Set
    End Property
#End Region

#Region "表單名稱,在addon運行檔配置表單名稱時使用,可略過名稱  ex:A L1_V_1"
    ''' <summary>
    ''' The getter prefixes B1Addon.b.FolderForm while the setter stores the bare name, so a read
    ''' does not return what was written: with FolderForm "C:\Forms\" and a set value of
    ''' "Order.srf", the getter yields "C:\Forms\Order.srf".
    ''' </summary>
    Public Property FormFileName As String
        Get
            Return B1Addon.b.FolderForm & _FormFileName
        End Get
        Set(value As String)
            _FormFileName = value
        End Set
    End Property
#End Region

#Region "表單所在命名空間及檔名,用於讀取嵌入資源使用"
    Public Property MyNameSpace As String
        Get
            Return _MyNamespace
        End Get
        Set(value As String)
            _MyNamespace = value
        End Set
    End Property
#End Region

#Region "設定表單最大開啟數量，若沒有設定則不會限制數量"
    Public Property MaxOpenCount As Integer
        Get
            Return _MaxOpenCount
        End Get
        Set(value As Integer)
            _MaxOpenCount = value
        End Set
    End Property
#End Region

#Region "確認表單設計檔如何讀取,True=資源檔, False=使用FormFileName File讀取"
    Public Property FormFileIsResource As Boolean
        Get
            Return _FormFileResource
        End Get
        Set(value As Boolean)
            _FormFileResource = value
        End Set
    End Property
#End Region

#Region "表單內容的xmldocument,定義表單長像"
    Private _FormXmlDocument As Xml.XmlDocument
    ''' <summary>
    ''' The document is built lazily on the first read and then cached: load it from the embedded
    ''' resource or from the file path, merge child forms when CombinationForm is set, then
    ''' translate. Any exception leaves the cache as Nothing and returns Nothing, so the next read
    ''' tries the whole load again. A document assigned through the setter is returned by later
    ''' reads without any loading.
    ''' </summary>
    Public Property FormXmlDocument() As Xml.XmlDocument
        Get
            Try
                If _FormXmlDocument Is Nothing Then
                    _FormXmlDocument = New Xml.XmlDocument
                    If FormFileIsResource Then
                        ' The Using block disposes the stream after loading; a missing resource
                        ' gives a Nothing stream, which makes Load throw into the Catch below.
                        Using resourceStream As IO.Stream = GetFormResource()
                            _FormXmlDocument.Load(resourceStream)
                        End Using
                    Else
                        _FormXmlDocument.Load(Me.FormFileName())
                    End If


                    ' Merging happens before translation, so the child forms' items are translated
                    ' along with the parent's.
                    If CombinationForm = True Then  '合併子表單

                        For Each item As B1ChildFormSetting In _ChildSettingList
                            SAPBoAddon.B1Assistant.Form.CombineFormFile(_FormXmlDocument, item.FileName, item.rectangleUID)
                        Next

                    End If
                    Dim formTranslater As New SAPBoAddonUI.Translater
                    ' Translation works on a copy rebuilt from InnerXml. The cache is switched to
                    ' that copy only when a language package exists; otherwise the untranslated
                    ' document stays.
                    Dim formdoc As New Xml.XmlDocument
                    formdoc.LoadXml(_FormXmlDocument.InnerXml)
                    Dim languagePackage As New SAPBoAddonUI.B1FormLanguagePackage
                    languagePackage = LoadLanguagePackage()
                    If languagePackage Is Nothing = False Then
                        formTranslater.Translate(formdoc, languagePackage)
                        _FormXmlDocument = formdoc
                    End If

                End If

                Return _FormXmlDocument
            Catch ex As Exception
                _FormXmlDocument = Nothing
                Return _FormXmlDocument
            End Try
        End Get
        Set(value As Xml.XmlDocument)
            _FormXmlDocument = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the path from LanguagePackageForm, the client language name, a backslash, then
    ''' FormType plus ".xml". With LanguagePackageForm "C:\Lang\", a language printed as
    ''' "ln_English" and form type "X1", the file is "C:\Lang\ln_English\X1.xml".
    ''' LanguagePackageForm must end with a separator because none is added before the language
    ''' name. A missing folder or file returns Nothing, which leaves the form untranslated.
    ''' </summary>
    Private Function LoadLanguagePackage() As SAPBoAddonUI.B1FormLanguagePackage

        '组合出指定语系的包文件夹名称
        Dim languageFileName As String = B1Addon.b.SBOApp.Language.ToString
        Dim pacakgeDirectory As String = String.Format("{0}{1}\", B1Addon.b.LanguagePackageForm, languageFileName) '存放语系包的文件夹
        If IO.Directory.Exists(pacakgeDirectory) Then
            Dim packageFileName As String = String.Format("{0}{1}.xml", pacakgeDirectory, FormType)
            If IO.File.Exists(packageFileName) Then
                Dim packageObj As New SAPBoAddonUI.B1FormLanguagePackage
                packageObj = packageObj.LoadFrom(packageFileName)
                Return packageObj
            Else
                Return Nothing
            End If

        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "表單狀態設定"
    Public Property FormModeSetting As FormModeSetting
        Get
            Return _FormModeSetting
        End Get
        Set(value As FormModeSetting)
            _FormModeSetting = value
        End Set
    End Property
#End Region

#Region "新增資料時,是否需要從objectID賦予單號"
    '主要功能:設定是否需要自動使用objectID賦予單號
    '表單種類視設定的標單種類而定
    '1.需要依照指定作業類型來選擇objject
    '     1.out doc,purchase in doc
    Public Property AutoGetObjectNextNumber() As Boolean
        Get
            Return _AutoGetNextNumber
        End Get
        Set(value As Boolean)
            _AutoGetNextNumber = value
        End Set
    End Property
#End Region

#Region "設置ok按鈕的itemUID"
    Public Property ButtonOK As String
        Get
            Return _ButtonOK
        End Get
        Set(value As String)
            _ButtonOK = value
        End Set
    End Property
#End Region

#Region "設置cancel按鈕的itemUID"
    Public Property ButtonCancel As String
        Get
            Return _ButtonCancel
        End Get
        Set(value As String)
            _ButtonCancel = value
        End Set
    End Property
#End Region


#Region "設置matrixItem與addAddon的關聯設定"
    ''' <summary>
    ''' 設置matrixItem與addAddon的關聯設定
    ''' Add method
    ''' </summary>
    Public ReadOnly Property MatrixSetting As MatrixSettings
        Get
            Return _mtxSetting
        End Get
    End Property
#End Region
#End Region

#Region "欄位"
    Private _FormType As String
    Private _FormFileName As String
    Private _B1Form As B1Form
#End Region

    Friend _B1FormSubType As Type
End Class
#End Region
