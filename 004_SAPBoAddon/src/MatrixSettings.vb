''' <summary>
''' Keeps a form's matrix settings in a VB Collection keyed by MtxUID. The caller sets the inherited
''' properties on this object and then calls Add, which copies them into a new MatrixSetting,
''' records its button UIDs and resets the staging values. GetButtonMatrix later maps a pressed
''' button and pane level back to the stored setting and the button kind.
''' </summary>
Public Class MatrixSettings
    Inherits MatrixSetting

#Region "欄位與新增方法"
    Private _Items As Collection = New Collection
    Private _ListFormItems As Object = New ArrayList()
    Public Enum ButtonType
        bt_AddLine
        bt_DelLine
    End Enum

    ''' <summary>
    ''' MtxUID is the Collection key, so it must be unique: a repeated UID makes Collection.Add
    ''' throw, and then neither the button list nor the staging values change.
    ''' </summary>
    Public Sub Add()

        Dim _mxtsetting As New MatrixSetting

        With _mxtsetting
            .MtxUID = MtxUID
            .TableName = TableName
            .AutoLineKeyCol = AutoLineKeyCol
            .MenuAddNewLine = MenuAddNewLine
            .PrimaryLineCol = PrimaryLineCol
            .TableKeyField = TableKeyField
            .TableVisOrder = TableVisOrder
            .addButtonUID = addButtonUID
            .delButtonUID = delButtonUID
            .PaneLevel = PaneLevel
            .AutoAddNewLine = AutoAddNewLine
            .AffectsFormModeAddRow = AffectsFormModeAddRow
            .AffectsFormModeDelRow = AffectsFormModeDelRow
            .BeforeSaveDeleteNoValueLine = BeforeSaveDeleteNoValueLine
            .NotAllowNoLineSave = NotAllowNoLineSave
            .BeforeSaveFixDbDataSourceData = BeforeSaveFixDbDataSourceData
            .AddLineAfterButtonPressed = AddLineAfterButtonPressed
            .DeleteLineAfterButtonPressed = DeleteLineAfterButtonPressed

            MatrixSettingItems.Add(_mxtsetting, _mxtsetting.MtxUID)

            ' Keeps the button list free of repeats; a button UID left unset is recorded once as
            ' Nothing.
            If _ListFormItems.Contains(.addButtonUID) = False Then
                _ListFormItems.Add(.addButtonUID)
            End If

            If _ListFormItems.Contains(.delButtonUID) = False Then
                _ListFormItems.Add(.delButtonUID)
            End If

        End With

        With Me
            .MtxUID = Nothing
            .TableName = Nothing
            .AutoLineKeyCol = Nothing
            .MenuAddNewLine = False
            .PrimaryLineCol = Nothing
            .TableKeyField = Nothing
            .TableVisOrder = Nothing
            .addButtonUID = Nothing
            .delButtonUID = Nothing
            .PaneLevel = 0
            .AutoAddNewLine = True
            .AffectsFormModeAddRow = False
            .AffectsFormModeDelRow = True
            .BeforeSaveDeleteNoValueLine = False
            .BeforeSaveFixDbDataSourceData = False
            .NotAllowNoLineSave = False
            .AddLineAfterButtonPressed = True
            .DeleteLineAfterButtonPressed = True
        End With

    End Sub

#End Region


    ''' <summary>
    ''' ArrayList.Contains compares with String.Equals, so the match is exact and case-sensitive.
    ''' </summary>
    Public Function RelationshipFormItem(ByVal ItemUID As String) As Boolean
        If _ListFormItems.Contains(ItemUID) Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' The i-th matrix setting (from 0): one already added, or, for the next index, the staging
    ''' entry that Add stores as that one.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal i As Integer) As MatrixSetting
        Get
            ' VB Collection indexes start at 1, hence i + 1. Any index at or past Count returns
            ' this staging object itself.
            Return If(i < _Items.Count, _Items(i + 1), Me)
        End Get
    End Property

    Public Sub MatrixSettingRemove(ByVal Key As String)
        MatrixSettingItems.Remove(Key)
    End Sub

    ''' <summary>
    ''' A key that is not in the Collection throws ArgumentException; call Exists first when the key
    ''' may be absent.
    ''' </summary>
    Public Function MatrixSettingItem(ByVal Key As String) As MatrixSetting
        MatrixSettingItem = _Items(Key)
    End Function
    Public ReadOnly Property MatrixSettingItems() As Collection
        Get
            MatrixSettingItems = _Items
        End Get
    End Property

    Public Function Exists(ByVal Key As String) As Boolean
        If _Items.Contains(Key) = True Then
            Exists = True
        Else
            Exists = False
        End If
    End Function

    ''' <summary>
    ''' Scans in insertion order and returns the first setting on the given pane whose add or delete
    ''' UID matches, testing add before delete. With settings A (add "b1", pane 1) and B (add "b1",
    ''' pane 2), button "b1" on pane 2 returns B as bt_AddLine. With no match it returns Nothing and
    ''' leaves butType unchanged.
    ''' </summary>
    Public Function GetButtonMatrix(butUID As String, ByRef butType As ButtonType, PaneLevel As Integer) As MatrixSetting

        For Each item As MatrixSetting In Me.MatrixSettingItems

            If item.addButtonUID = butUID And item.PaneLevel = PaneLevel Then
                butType = ButtonType.bt_AddLine
                Return item
            ElseIf item.delButtonUID = butUID And item.PaneLevel = PaneLevel Then
                butType = ButtonType.bt_DelLine
                Return item
            End If

        Next

        Return Nothing

    End Function

End Class
