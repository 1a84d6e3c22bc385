' Sends internal client messages through the company's MessagesService. One overload sends plain
' text to a single user. The other runs a SQL query and spreads the result over one or more
' messages as data columns, with the first column marked as a link. Each message gets its own
' recipient list and columns, built from a fresh data interface, and is sent before the next one
' is built.
Imports System
Imports System.Data

Namespace B1Assistant
''' <summary>
''' 消息查询模块，此模块可以轻松将大量的SQL查询结果发送到非常大的收件人列表。
''' </summary>
''' <remarks></remarks>
Public Class SendMessage

    ''' <summary>
    ''' Both fields are set from the constructor arguments. These instances, not the ones in
    ''' B1Connections, are used for sending.
    ''' </summary>
    Public SBOApp As SAPbouiCOM.Application
    Public SBOCompany As SAPbobsCOM.Company


    ''' <summary>
    ''' 初始化
    ''' </summary>
    ''' <param name="sboApp"></param>
    ''' <param name="sboCompany"></param>
    ''' <remarks></remarks>
    Public Sub New(sboApp As SAPbouiCOM.Application, sboCompany As SAPbobsCOM.Company)

        ' These checks only look at the shared B1Connections instance. The objects passed in are
        ' stored without being checked.
        If B1Connections.CreateInstance.SBOApp Is Nothing Then Throw New Exception("Sbo Application Object is not initialized.")
        If B1Connections.CreateInstance.SBOCompany Is Nothing Then Throw New Exception("Sbo Company Object is not initialized.")

        Me.SBOApp = sboApp
        Me.SBOCompany = sboCompany

    End Sub


    ''' <summary>
    ''' 发送文本Message.
    ''' </summary>
    ''' <param name="Subject">Message主题</param>
    ''' <param name="msgText">message内容，不能超过2000字节</param>
    ''' <param name="List_RecipientUserCode">收件人SBO用户编码</param>
    ''' <remarks></remarks>
    Public Sub SendMessage(ByVal Subject As String, ByVal msgText As String, ByVal List_RecipientUserCode As String)
        Dim sboMsg As SAPbobsCOM.Message
        Dim sboMsgSrv As SAPbobsCOM.MessagesService
        Dim sboRec As SAPbobsCOM.RecipientCollection
        Dim RecipientIndex As Integer = 0
        Dim UserCode As String


        Try

            sboMsgSrv = SBOCompany.GetCompanyService.GetBusinessService(SAPbobsCOM.ServiceTypes.MessagesService)
            sboMsg = sboMsgSrv.GetDataInterface(SAPbobsCOM.MessagesServiceDataInterfaces.msdiMessage)

            sboRec = sboMsg.RecipientCollection

            sboMsg.User = SBOCompany.UserSignature
            sboMsg.Subject = Subject
            sboMsg.Text = msgText


            ' The single user code is wrapped in a one-item array, so this overload always sends
            ' to exactly one recipient.
            For Each UserCode In New String() {List_RecipientUserCode}

                sboRec.Add()
                ' Add appends an empty recipient. RecipientIndex tracks its position so that the
                ' properties are set on the entry just added.
                sboRec.Item(RecipientIndex).SendInternal = SAPbobsCOM.BoYesNoEnum.tYES
                sboRec.Item(RecipientIndex).UserCode = UserCode
                RecipientIndex = RecipientIndex + 1
            Next

            sboMsgSrv.SendMessage(sboMsg)

        Catch ex As Exception
            ' The original exception is replaced, so its message and details are not passed to the
            ' caller.
            Throw New Exception("send message failed.")
        End Try

    End Sub

    ''' <summary>
    ''' 发送SQL查询消息.
    ''' </summary>
    ''' <param name="Subject">Message主题</param>
    ''' <param name="msgText">message内容，如果不需要带入message内容输入空串或者null</param>
    ''' <param name="FirstField_LinkObjectCode">标注第一个字段为联动列，指定其跟SBO对象的链接（类似于简化的UDF帮助）</param>
    ''' <param name="List_RecipientUserCode">收件人SBO用户编码，为string数组</param>
    ''' <param name="RowsInAMsg">每个消息中带入的SQL查询结果记录数</param>
    ''' <remarks>不支持中文！</remarks>
    Public Sub SendMessage(ByVal Subject As String, ByVal List_RecipientUserCode As String(), ByVal msgSQL As String, ByVal FirstField_LinkObjectCode As String, Optional ByVal RowsInAMsg As Integer = 500, Optional ByVal msgText As String = "")

        Dim sboMsg As SAPbobsCOM.Message
        Dim sboMsgSrv As SAPbobsCOM.MessagesService
        Dim sboRec As SAPbobsCOM.RecipientCollection
        Dim RecipientIndex As Integer = 0
        Dim UserCode As String

        Dim colMDL As SAPbobsCOM.MessageDataLines
        Dim MDL As SAPbobsCOM.MessageDataLine
        Dim MDCs As SAPbobsCOM.MessageDataColumns
        Dim MDC As SAPbobsCOM.MessageDataColumn

        Dim ColumnIndex As Integer = 1

        Dim oRs As SAPbobsCOM.Recordset
        Dim MsgCount As Integer
        Dim j As Integer
        Dim oField As SAPbobsCOM.Field
        Dim RecordIndex As Integer

        Try

            oRs = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            sboMsgSrv = SBOCompany.GetCompanyService.GetBusinessService(SAPbobsCOM.ServiceTypes.MessagesService)

            ' The whole result is loaded once, and every message below is built by re-walking this
            ' same recordset.
            oRs.DoQuery(msgSQL)

            ' One message for each RowsInAMsg rows, and one with the columns alone for no rows. For
            ' example, 1200 rows with RowsInAMsg 500 give 3 messages, j = 0, 1 and 2.
            MsgCount = (oRs.RecordCount - 1) \ RowsInAMsg

            ' The loop runs MsgCount + 1 times. A RowsInAMsg of 0 or less makes the division above
            ' throw, and no message is sent.
            For j = 0 To MsgCount
                sboMsg = sboMsgSrv.GetDataInterface(SAPbobsCOM.MessagesServiceDataInterfaces.msdiMessage)
                ' A new message object starts with empty recipient and column collections, so the
                ' indexes restart at their first values for each message.
                RecipientIndex = 0
                ColumnIndex = 1

                MDCs = sboMsg.MessageDataColumns
                sboRec = sboMsg.RecipientCollection

                sboMsg.User = SBOCompany.UserSignature
                If Not String.IsNullOrEmpty(msgText) Then
                    sboMsg.Text = msgText
                End If
                sboMsg.Subject = Subject

                ' The same recipients are added to every message in the batch.
                For Each UserCode In List_RecipientUserCode

                    sboRec.Add()
                    sboRec.Item(RecipientIndex).SendInternal = SAPbobsCOM.BoYesNoEnum.tYES
                    sboRec.Item(RecipientIndex).UserCode = UserCode

                    RecipientIndex = RecipientIndex + 1
                Next

                ' The outer loop is over columns and the inner loop over rows. The message is
                ' filled column by column, with each column holding the values of this batch's
                ' rows.
                For Each oField In oRs.Fields
                    MDC = MDCs.Add()
                    'message数据列名是必须的
                    MDC.ColumnName = oField.Name
                    '默认所有查询字段皆可链接到SBO数据库指定对象的DOC_ENTRY记录，SBO客户端只识别这个Msg，仅带入值和必要的信息（该记录的DOCENTRY需用户自己填充，否则默认跟你输入的对象类型相关的宏菜单里面的第一条记录）
                    If ColumnIndex = 1 Then
                        ' Only the first query column is flagged as a link column in the message.
                        MDC.Link = SAPbobsCOM.BoYesNoEnum.tYES
                    End If
                    colMDL = MDC.MessageDataLines


                    ' The recordset is rewound for every column, because the previous column's
                    ' pass left it at the end. Rows outside batch j are stepped over, so each
                    ' column takes exactly its batch's slice.
                    oRs.MoveFirst()
                    For RecordIndex = 1 To oRs.RecordCount
                        ' Only the rows of message j go into it.
                        If (RecordIndex - 1) \ RowsInAMsg <> j Then
                            oRs.MoveNext()
                            Continue For
                        End If

                        MDL = colMDL.Add()
                        ' oField is bound to the current record, so after MoveFirst/MoveNext its
                        ' Value is the value of this column in the current row.
                        MDL.Value = oField.Value

                        '填充第一个字段的链接信息，传入的参数里，FirstField_LinkObjectCode不为空可链接的数据库对象编码，SBO的内部标识，如 2表示BP
                        If ColumnIndex = 1 AndAlso Not String.IsNullOrEmpty(FirstField_LinkObjectCode) Then
                            ' The row's object type and key come from the first column's own
                            ' value, so the first query column must hold the linked object's key.
                            MDL.Object = FirstField_LinkObjectCode
                            MDL.ObjectKey = oField.Value
                        End If
                        oRs.MoveNext()
                    Next


                    ColumnIndex += 1

                Next oField

                sboMsgSrv.SendMessage(sboMsg)
            Next j

        Catch ex As Exception
            ' Errors are shown in a message box rather than thrown. Messages sent before the
            ' failure are not recalled.
            MsgBox(ex.Message)
        End Try

    End Sub

End Class
End Namespace
