Namespace B1FormList
    ''' <summary>
    ''' What a caller asks of the pick list: its SQL, its grid and where the chosen values go.
    ''' </summary>
    Public Class B1FormListSetting
        Public ObjectUID As String
        Public FormType As String
        Public FormUID As String
        Public ItemUID As String
        Public ItemCol As String
        Public ItemRow As Integer
        Public FillSelectedField As String
        Public ItemKeyCol As String
        Public dbDatasource As String
        Public FillValueType As FL_FillValueType
        Public FindField As String
        Public ListSQL As String
        Public SelectionMode As SAPbouiCOM.BoMatrixSelect = SAPbouiCOM.BoMatrixSelect.ms_Single
        Public CollapseLevel As Integer
        ''' <summary>
        ''' Grid column settings, keyed from 1 in the grid's column order.
        ''' </summary>
        Public MtxColumns As New Dictionary(Of Integer, Column)

        Public Class Column
            Public Enabled As Boolean
            Public Title As String
            Public Visible As Boolean = True
            Public Sort As Boolean
        End Class
    End Class

    ''' <summary>
    ''' A pick-list event: the caller's settings, and the chosen rows once they are chosen.
    ''' </summary>
    Public Class B1FormListEvents
        Inherits B1AddonBase.AddonEvent
        Public FillSelectedField As String
        Public FatherItemKeyColumn As String
        Public dbDataSource As String
        Public EventType As B1FormListEventType
        Public FillValueType As String
        Public ListFormUID As String
        Public ListFormType As String
        Public SelectedDataTable As SAPbouiCOM.DataTable
        Public SelectedDtUID As String
        Public CloseForm As Boolean
    End Class

    Public Enum B1FormListEventType
        et_CreateListForm
        et_SelectedList
    End Enum

    ''' <summary>
    ''' Where the chosen values go: an edit or matrix of a client screen, or of an add-on screen
    ''' (through its data source), or new matrix lines.
    ''' </summary>
    Public Enum FL_FillValueType
        B1Edit
        B1Matrix
        AddonEdit
        AddonMatrix
        AddonMatrix_Insert
    End Enum
End Namespace
