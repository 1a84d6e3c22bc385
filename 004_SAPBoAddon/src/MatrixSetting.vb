''' <summary>
''' Describes how one matrix on a form ties to its data table and row buttons: the matrix UID, the
''' table name, the names of the key and visible-order fields, the add and delete button item UIDs,
''' the pane level those buttons sit on, and Boolean switches for adding rows, deleting rows and
''' pre-save checks. The class only holds these values and performs none of the behaviour they name.
''' MatrixSettings inherits it and uses its own inherited properties as a staging entry, which is
''' copied into a fresh MatrixSetting on each Add.
''' </summary>
Public Class MatrixSetting

#Region "欄位"
    Private _MtxUID As String
    Private _TableName As String
    Private _AutoLineKeyCol As String
    Private _PrimaryLineCol As String
    ''' <summary>
    ''' The defaults name the LineId and VisOrder columns that SAP Business One line tables carry.
    ''' MatrixSettings.Add resets both to Nothing on its staging entry, so any matrix staged after
    ''' the first must set them.
    ''' </summary>
    Private _tableKeyField As String = "LineId"
    Private _tableVisOrderField As String = "VisOrder"
    ''' <summary>
    ''' By default an added row is flagged as not affecting the form mode and a deleted row as
    ''' affecting it.
    ''' </summary>
    Private _AffectsFormModeAddRow As Boolean = False
    Private _AffectsFormModeDelRow As Boolean = True
    ''' <summary>
    ''' MatrixSettings records both button UIDs so that RelationshipFormItem can recognise the
    ''' buttons.
    ''' </summary>
    Private _delItemUID As String
    Private _addItemUID As String
    Private _AutoAddNewLine As Boolean = True

    ''' <summary>
    ''' AutoAddNewLine is True here and is reset to True after each MatrixSettings.Add.
    ''' MenuAddNewLine, BeforeSaveDeleteNoValueLine and NotAllowNoLineSave also start as True but
    ''' are reset to False, so their True defaults apply only to the first staged matrix.
    ''' </summary>
    Private _MenuAddNewLine As Boolean = True
    ''' <summary>
    ''' A button resolves to this matrix in MatrixSettings.GetButtonMatrix only when this value
    ''' equals the pane level passed there exactly; the default is 0.
    ''' </summary>
    Private _PaneLevel As Integer

    Private _befSaveLoadData As Boolean = False

    Private _befSaveDelNoKeyColValue As Boolean = True

    Private _NotAllowNoLine As Boolean = True

    Private _BeforeSaveFixDbDataSourceData As Boolean = False

    Private _UpdateDataTodbDataSource As Boolean = False
    Private _AddLineAfterButtonPressed As Boolean = True
    Private _DeleteLineAfterButtonPressed As Boolean = True
#End Region

#Region "屬性"

    Public Property DeleteLineAfterButtonPressed As Boolean
        Get
            Return _DeleteLineAfterButtonPressed
        End Get
        Set(value As Boolean)
            _DeleteLineAfterButtonPressed = value
        End Set
    End Property
    Public Property AddLineAfterButtonPressed As Boolean
        Get
            Return _AddLineAfterButtonPressed
        End Get
        Set(value As Boolean)
            _AddLineAfterButtonPressed = value
        End Set
    End Property
    Public Property UpdateDataTodbDataSource As Boolean
        Get
            Return _UpdateDataTodbDataSource
        End Get
        Set(value As Boolean)
            _UpdateDataTodbDataSource = value
        End Set
    End Property

    Public Property BeforeSaveFixDbDataSourceData As Boolean
        Get
            Return _BeforeSaveFixDbDataSourceData
        End Get
        Set(value As Boolean)
            _BeforeSaveFixDbDataSourceData = value
        End Set
    End Property

    Public Property NotAllowNoLineSave As Boolean
        Get
            Return _NotAllowNoLine
        End Get
        Set(value As Boolean)
            _NotAllowNoLine = value
        End Set
    End Property


    Public Property BeforeSaveDeleteNoValueLine As Boolean
        Get
            Return _befSaveDelNoKeyColValue
        End Get
        Set(value As Boolean)
            _befSaveDelNoKeyColValue = value
        End Set
    End Property

    Public Property AutoAddNewLine As Boolean
        Get
            Return _AutoAddNewLine
        End Get
        Set(value As Boolean)
            _AutoAddNewLine = value
        End Set
    End Property

    Public Property MenuAddNewLine As Boolean
        Get
            Return _MenuAddNewLine
        End Get
        Set(value As Boolean)
            _MenuAddNewLine = value
        End Set
    End Property

    Public Property AffectsFormModeAddRow As Boolean
        Get
            Return _AffectsFormModeAddRow
        End Get
        Set(value As Boolean)
            _AffectsFormModeAddRow = value
        End Set
    End Property


    Public Property AffectsFormModeDelRow As Boolean
        Get
            Return _AffectsFormModeDelRow
        End Get
        Set(value As Boolean)
            _AffectsFormModeDelRow = value
        End Set
    End Property


    Public Property MtxUID As String
        Get
            Return _MtxUID
        End Get
        Set(value As String)
            _MtxUID = value
        End Set
    End Property


    Public Property TableName As String
        Get
            Return _TableName
        End Get
        Set(value As String)
            _TableName = value
        End Set
    End Property


    Public Property TableKeyField As String
        Get
            Return _tableKeyField
        End Get
        Set(value As String)
            _tableKeyField = value
        End Set
    End Property


    Public Property TableVisOrder As String
        Get
            Return _tableVisOrderField
        End Get
        Set(value As String)
            _tableVisOrderField = value
        End Set
    End Property

    Public Property AutoLineKeyCol As String
        Get
            Return _AutoLineKeyCol
        End Get
        Set(value As String)
            _AutoLineKeyCol = value
        End Set
    End Property


    Public Property PrimaryLineCol As String
        Get
            Return _PrimaryLineCol
        End Get
        Set(value As String)
            _PrimaryLineCol = value
        End Set
    End Property

    Public Property delButtonUID As String
        Get
            Return _delItemUID
        End Get
        Set(value As String)
            _delItemUID = value
        End Set
    End Property

    Public Property addButtonUID As String
        Get
            Return _addItemUID
        End Get
        Set(value As String)
            _addItemUID = value
        End Set
    End Property

    Public Property PaneLevel As Integer
        Get
            Return _PaneLevel
        End Get
        Set(value As Integer)
            _PaneLevel = value
        End Set
    End Property

#End Region


End Class
