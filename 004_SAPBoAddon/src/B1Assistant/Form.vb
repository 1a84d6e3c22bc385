' Shared helpers for an SAP Business One UI add-on that work on forms. They load form XML into the
' running application, giving each instance a unique ID and an optional limit on open copies, and
' read or fill the key of a form's business object. They also switch the browse-by field with the
' form mode, write Choose From List selections into data sources, and merge a second form's XML
' into a base form inside a rectangle item. Every method goes through the shared SBOApp and
' SBOCompany, which the type initializer sets once from B1Connections. The path and stream
' overloads parse XML and delegate to the XmlDocument overload, which CombineFormFile's edited
' document can also be passed to.
Imports System.Xml
Imports SAPbouiCOM
Imports SAPbobsCOM

Namespace B1Assistant
Public Class Form

    ''' <summary>
    ''' Shared UI application handle used by every method here; assigned only in the shared
    ''' constructor.
    ''' </summary>
    Public Shared SBOApp As SAPbouiCOM.Application
    ''' <summary>
    ''' Shared company connection, used here only to create Recordsets for the next-key query.
    ''' </summary>
    Public Shared SBOCompany As SAPbobsCOM.Company

    ''' <summary>
    ''' Runs once, before the first use of any shared member. Both B1Connections objects must
    ''' already exist, or the exception surfaces to the caller wrapped in a
    ''' TypeInitializationException and the class stays unusable.
    ''' </summary>
    Shared Sub New()
        If B1Connections.CreateInstance().SBOApp Is Nothing Then
            Throw New Exception("Sbo Application Object is not initialized.")
        Else
            If B1Connections.CreateInstance().SBOCompany Is Nothing Then
                Throw New Exception("Sbo Company Object is not initialized.")
            Else
                SBOApp = B1Connections.CreateInstance().SBOApp
                SBOCompany = B1Connections.CreateInstance.SBOCompany
            End If
        End If
    End Sub

#Region "LoadForm"

    ''' <summary>
    ''' 加载窗体到SBO应用程序
    ''' </summary>
    ''' <param name="oXMLfrm"></param>
    ''' <param name="ImageFolder"></param>
    ''' <param name="Visible"></param>
    ''' <param name="MaxCount">可以打开窗体的个数，默认不限制</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadToSBOApplciation(ByVal oXMLfrm As Xml.XmlDocument, ByVal ImageFolder As String, Optional ByVal Visible As Boolean = True, Optional ByVal MaxCount As Integer = -1) As SAPbouiCOM.Form
        '<----变量定义用于整合，并确保每一个Form的ID都是一个独立的-------->
        Dim fileName As String '图片文件名
        ' Stays "-1" if the form element has no FormType attribute, so the generated uid would
        ' then start with "-1_".
        Dim FatherFormType As String = "-1"
        Dim SUniqueid As String
        ' maxFormId starts at 0, so the first open instance of a type gets suffix 1.
        Dim maxFormId, i As Integer
        Dim formId As Integer = 0
        Dim formCount As Integer = 0

        ' Width and height from the XML are reapplied after loading, but only when both were found
        ' and are non-zero.
        Dim OWidth As Integer = 0 'the form's width , if is 0 not set
        Dim OHeight As Integer = 0 'the form's height , if is 0 not set
        Dim specificList As XmlNodeList
        Dim node As Xml.XmlNode
        Try
            ' Image paths are rewritten in place, so the caller's XmlDocument is changed by this
            ' call.
            specificList = oXMLfrm.GetElementsByTagName("specific")
            For Each node In specificList '判断设置图片的路径
                If node.Attributes.Count > 0 Then
                    ' Only the first attribute of each specific element is checked, so an image
                    ' attribute in any other position is left as it is.
                    If node.Attributes.Item(0).Name = "image" Then
                        Try
                            ' Only absolute paths containing ":\" are redirected. For example,
                            ' "C:\img\logo.bmp" keeps "logo.bmp" and becomes ImageFolder &
                            ' "logo.bmp". The folder is concatenated directly, so it needs its own
                            ' trailing backslash.
                            If node.Attributes.Item(0).Value Like "*:\*" Then
                                fileName = node.Attributes.Item(0).Value.Substring(node.Attributes.Item(0).Value.LastIndexOf("\") + 1, node.Attributes.Item(0).Value.Length - node.Attributes.Item(0).Value.LastIndexOf("\") - 1)
                                node.Attributes.Item(0).Value = ImageFolder & fileName
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next

            ' If the document has no form element, node is Nothing and the attribute loop throws,
            ' which is rewrapped below as a load failure.
            node = oXMLfrm.SelectSingleNode("descendant::form") '判断可以打开FORM的个数
            For i = 0 To node.Attributes.Count - 1
                If node.Attributes.Item(i).Name = "FormType" Then
                    FatherFormType = node.Attributes.Item(i).InnerText
                    '通过FormType计算打开的FORM是第几个
                    For ll As Integer = 0 To SBOApp.Forms.Count - 1
                        If FatherFormType = SBOApp.Forms.Item(ll).TypeEx Then
                            Try
                                formId = CInt(SBOApp.Forms.Item(ll).UniqueID.Replace(FatherFormType & "_", ""))
                                If formId > maxFormId Then maxFormId = formId
                                formCount += 1
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    ' With MaxCount 2 and the two forms above, this throws. The message is
                    ' rewrapped with the "Load form faild," prefix in the outer Catch.
                    If MaxCount <> -1 AndAlso formCount >= MaxCount Then
                        Throw New Exception(String.Format("the [{0}] form can't open more than {1} count.", FatherFormType, MaxCount))
                    End If
                ElseIf node.Attributes.Item(i).Name = "visible" Then
                    ' The visible flag from the caller overrides whatever the XML says.
                    If Visible Then
                        node.Attributes.Item(i).InnerText = 1
                    Else
                        node.Attributes.Item(i).InnerText = 0
                    End If
                ElseIf node.Attributes.Item(i).Name = "width" Then
                    OWidth = CInt(node.Attributes.Item(i).InnerText)
                ElseIf node.Attributes.Item(i).Name = "height" Then
                    OHeight = CInt(node.Attributes.Item(i).InnerText)
                End If
            Next

            ' This second pass runs after the first so that FatherFormType and maxFormId are known
            ' before the uid is built. If the form element has no uid attribute, nothing is loaded
            ' and Nothing is returned.
            For i = 0 To node.Attributes.Count - 1 '设置FORM的UnicID
                If (node.Attributes.Item(i).Name = "uid") Then
                    SUniqueid = FatherFormType & "_" & (maxFormId + 1).ToString
                    node.Attributes.Item(i).InnerText = SUniqueid
                    ' The whole modified document, with its new uid, is sent as a batch. The form
                    ' is then fetched by that same uid.
                    SBOApp.LoadBatchActions(oXMLfrm.InnerXml)
                    Dim ret_str As String = SBOApp.GetLastBatchResults()
                    Dim retform As SAPbouiCOM.Form = SBOApp.Forms.Item(SUniqueid)
                    ' Both dimensions must be non-zero. Each one is set only when it differs from
                    ' what the application produced.
                    If Not OHeight = 0 And Not OWidth = 0 Then
                        If retform.Width <> OWidth Then
                            retform.Width = OWidth
                        End If
                        If retform.Height <> OHeight Then
                            retform.Height = OHeight
                        End If
                    End If
                    Return retform
                End If

            Next
            Return Nothing
        Catch ex As Exception
            ' Any failure, including the MaxCount limit, reaches the caller as a new Exception
            ' whose message carries the original text.
            Throw New Exception("Load form faild," & ex.Message)
        Finally
            node = Nothing
            specificList = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the file at formPath and defers all rewriting and loading to the XmlDocument
    ''' overload. Parse errors are rethrown as they are.
    ''' </summary>
    Public Shared Function LoadToSBOApplciation(ByVal formPath As String, ByVal ImageFolder As String, Optional ByVal Visible As Boolean = True, Optional ByVal MaxCount As Integer = -1) As SAPbouiCOM.Form
        Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        Try
            xmlDoc.Load(formPath)
            LoadToSBOApplciation = LoadToSBOApplciation(xmlDoc, ImageFolder, Visible, MaxCount)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Same as the path overload, but reads the XML from an already-open stream, which this method
    ''' does not close.
    ''' </summary>
    Public Shared Function LoadToSBOApplciation(ByVal tobjStream As System.IO.Stream, ByVal ImageFolder As String, Optional ByVal Visible As Boolean = True, Optional ByVal MaxCount As Integer = -1) As SAPbouiCOM.Form
        Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        Try
            xmlDoc.Load(tobjStream)
            LoadToSBOApplciation = LoadToSBOApplciation(xmlDoc, ImageFolder, Visible, MaxCount)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "GetObjectType|GetObjectKey|SetNextObjectKey|GetFatherForm..."
    ''' <summary>
    ''' Returns the business object type as a string. It returns the Integer -1 when the type text
    ''' is empty or reading it throws, so callers receive an Object of either kind.
    ''' </summary>
    Public Shared Function GetBusinessObjectType(ByVal oform As SAPbouiCOM.Form)
        Try
            If Not oform.BusinessObject.Type.ToString = "" Then
                Return oform.BusinessObject.Type.ToString
            Else
                Return -1
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reads the key shown in the item named by DataBrowser.BrowseBy. Any failure, such as no
    ''' browse-by item or an item that is not an EditText, yields -1.
    ''' </summary>
    Public Shared Function GetObjectKey(ByVal oform As SAPbouiCOM.Form)
        Try
            Dim otxt As SAPbouiCOM.EditText = oform.Items.Item(oform.DataBrowser.BrowseBy.ToString).Specific
            Return otxt.Value
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Unlike GetObjectKey, this reads the key from the bound DBDataSource at its current Offset
    ''' with trailing spaces trimmed. It therefore needs the browse-by EditText to be bound to a DB
    ''' table.
    ''' </summary>
    Public Shared Function GetObjectKeyEx(ByVal oform As SAPbouiCOM.Form)
        Try
            Dim otxt As SAPbouiCOM.EditText = oform.Items.Item(oform.DataBrowser.BrowseBy.ToString).Specific
            Dim odbdatasource As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(otxt.DataBind.TableName)
            Return odbdatasource.GetValue(otxt.DataBind.Alias, odbdatasource.Offset).TrimEnd
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Searches open forms for one whose TypeEx is in FatherType and tries to select it. A form is
    ''' returned only when Select throws and, after a 100 ms pause, the active form is still
    ''' formUID. In that case formUID is reselected and that candidate is returned. Otherwise the
    ''' result is Nothing, as it is on any outer error.
    ''' </summary>
    Public Shared Function GetFatherForm(ByVal formUID As String, ByVal FatherType() As String) As SAPbouiCOM.Form
        Dim ll, i As Integer
        Dim returnvalue As SAPbouiCOM.Form = Nothing
        Dim Child As SAPbouiCOM.Form
        Dim Father As SAPbouiCOM.Form
        Dim System_ActiveForm As SAPbouiCOM.Form
        Try
            System_ActiveForm = SBOApp.Forms.Item(formUID)
            For ll = 0 To SBOApp.Forms.Count - 1 '循环所有的FORM
                Father = SBOApp.Forms.Item(ll)
                For i = 0 To FatherType.Length - 1 '循环要查询的FatherForm的类型
                    If Father.TypeEx = FatherType(i) Then
                        Try
                            Father.Select()
                        Catch ex As Exception
                            System.Threading.Thread.Sleep(100)
                            Child = SBOApp.Forms.ActiveForm
                            If System_ActiveForm.UniqueID = Child.UniqueID Then
                                System_ActiveForm.Select()
                                Return Father
                            End If
                        End Try
                    End If
                Next
            Next
            Return returnvalue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the browse-by field with AutoKey from ONNM for the form's business object type. It
    ''' acts only when TypeEx matches, Mode equals 3 and the form is not a system form, and
    ''' afterwards it disables the field.
    ''' </summary>
    Public Shared Sub SetNextObjectKey(ByVal oform As SAPbouiCOM.Form, ByVal formTypeEx As String)
        Dim frozen As Boolean = False
        Dim otxt As SAPbouiCOM.EditText
        Dim orecords As SAPbobsCOM.Recordset
        Dim sqlstr As String = "Select AutoKey from [ONNM] where ObjectCode = '[%ObjectCode]'"
        Try
            If oform.TypeEx = formTypeEx Then
                ' The form is frozen during the update. The frozen flag lets the Catch unfreeze it
                ' if a later step throws, so the form is not left frozen.
                If oform.Mode = 3 And Not oform.IsSystem Then
                    oform.Freeze(True)
                    frozen = True
                    otxt = oform.Items.Item(oform.DataBrowser.BrowseBy).Specific
                    orecords = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Single quotes in the object type are doubled before the type is put into the
                    ' query text.
                    orecords.DoQuery(Replace(sqlstr, "[%ObjectCode]", Replace(oform.BusinessObject.Type, "'", "''")))
                    otxt.Value = CStr(orecords.Fields.Item(0).Value)
                    ' Focus is moved to item "1" before disabling the key field, because the
                    ' active item cannot be disabled.
                    oform.ActiveItem = "1"
                    oform.Items.Item(oform.DataBrowser.BrowseBy).Enabled = False
                    oform.Freeze(False)
                    frozen = False
                End If
            End If
        Catch ex As Exception
            If frozen Then oform.Freeze(False)
            ' The original error text is dropped; callers see only this fixed message.
            Throw New Exception("Get next objectkey faild.")
        End Try
    End Sub
    ''' <summary>
    ''' Narrower variant that acts only when the browse-by field is bound to DocEntry. It writes the
    ''' AutoKey only when it differs from the current key, and with Msg set it reports the new
    ''' number on the status bar. DocumentOnly is not read.
    ''' </summary>
    Public Shared Sub SetNextObjectKey(ByVal oform As SAPbouiCOM.Form, ByVal formTypeEx As String, ByVal Msg As Boolean, ByVal DocumentOnly As Boolean)
        Dim bound As Boolean = False
        Dim frozen As Boolean = False
        Dim otxt As SAPbouiCOM.EditText
        Dim orecords As SAPbobsCOM.Recordset
        Dim sqlstr As String = "Select AutoKey from [ONNM] where ObjectCode = '[%ObjectCode]'"
        Try
            If oform.TypeEx = formTypeEx Then
                If oform.Mode = 3 And Not oform.IsSystem Then
                    otxt = oform.Items.Item(oform.DataBrowser.BrowseBy).Specific
                    If otxt.DataBind.Alias = "DocEntry" Then
                        oform.Freeze(True)
                        frozen = True
                        orecords = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        orecords.DoQuery(Replace(sqlstr, "[%ObjectCode]", Replace(oform.BusinessObject.Type, "'", "''")))

                        Dim odatabind As SAPbouiCOM.DataBind = otxt.DataBind
                        ' Counts as bound only when both the alias and the table name are set and
                        ' DataBound is true. Only then are the value read and written through the
                        ' DBDataSource instead of the EditText.
                        If Not odatabind.Alias = "" And Not odatabind.TableName = "" And odatabind.DataBound = True Then
                            bound = True
                        Else
                            bound = False
                        End If

                        Dim currentkey As String
                        If bound Then
                            Dim odbdatasource As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(odatabind.TableName)
                            currentkey = odbdatasource.GetValue(odatabind.Alias, odbdatasource.Offset).TrimEnd
                        Else
                            currentkey = otxt.Value
                        End If

                        ' If the key already equals AutoKey, nothing is written and no message is
                        ' shown, but the field is still disabled below.
                        If Not currentkey = orecords.Fields.Item(0).Value.ToString Then
                            If bound Then
                                Dim ods As SAPbouiCOM.DBDataSource = oform.DataSources.DBDataSources.Item(odatabind.TableName)
                                ods.SetValue(odatabind.Alias, ods.Offset, orecords.Fields.Item(0).Value.ToString)
                            Else
                                otxt.Value = CStr(orecords.Fields.Item(0).Value)
                            End If
                            ' %0 is replaced with the EditText value and %1 with the business
                            ' object type.
                            If Msg Then SBOApp.StatusBar.SetText("Get BussinesObject Number %0./[%1]".Replace("%0", otxt.Value).Replace("%1", oform.BusinessObject.Type), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning)
                        End If
                        oform.Items.Item(oform.DataBrowser.BrowseBy).Enabled = False
                        oform.Freeze(False)
                        frozen = False
                    End If
                End If
            End If
        Catch ex As Exception
            If frozen Then oform.Freeze(False)
            Throw New Exception("Get next objectkey faild.")
        End Try
    End Sub


    ''' <summary>
    ''' 激活子窗体
    ''' </summary>
    ''' <param name="formUID">父窗体的对象</param>
    ''' <param name="childUID">激活子窗体的 UserData绑定的值，默认的为childUID</param>
    ''' <remarks></remarks>
    Public Shared Sub ActivateChildForm(ByVal formUID As String, Optional ByVal childUID As String = "childUID")
        ' The child form's UID is expected in the father's UserDataSource named childUID. Any
        ' failure, such as a missing source or a closed child, is silently ignored.
        Try
            Dim fatherForm As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
            Dim ChildForm As SAPbouiCOM.Form = SBOApp.Forms.Item(fatherForm.DataSources.UserDataSources.Item(childUID).Value)
            ChildForm.Select()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Points the form's Settings at the given matrix and turns on row formatting. System forms, an
    ''' empty or Nothing UID and items that are not matrices are skipped without error.
    ''' </summary>
    Public Shared Sub ChangePaneLevelSettingsMatrix(ByVal form As SAPbouiCOM.Form, ByVal MatrixUID As String)
        Try
            If form.IsSystem Then Exit Sub
            If MatrixUID = Nothing Then Exit Sub
            If Not form.Items.Item(MatrixUID).Type = BoFormItemTypes.it_MATRIX Then
                Exit Sub
            End If
            form.Settings.MatrixUID = MatrixUID
            form.Settings.EnableRowFormat = True
        Catch ex As Exception
            ' Rewraps the error with its original message only.
            Throw New Exception("" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the browse-by field in step with the form mode, for forms whose TypeEx equals
    ''' formType. Add mode fills the next key, Find mode enables the field for searching, and OK and
    ''' View modes lock it.
    ''' </summary>
    Public Shared Sub FormModeChange(ByVal oform As SAPbouiCOM.Form, ByVal formType As String)
        Dim frozen As Boolean = False
        Try
            If oform.TypeEx = formType Then
                oform.Freeze(True)
                frozen = True
                Dim urs As SAPbobsCOM.Recordset = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Select Case oform.Mode
                    Case SAPbouiCOM.BoFormMode.fm_ADD_MODE
                        ' SetNextObjectKey freezes and unfreezes the form itself while it is
                        ' already frozen here. Its own TypeEx and mode checks still apply.
                        SetNextObjectKey(oform, oform.TypeEx)

                    Case SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        oform.Items.Item(oform.DataBrowser.BrowseBy).Enabled = True
                    Case SAPbouiCOM.BoFormMode.fm_OK_MODE
                        oform.Items.Item(oform.DataBrowser.BrowseBy).Enabled = False
                    Case SAPbouiCOM.BoFormMode.fm_VIEW_MODE
                        oform.Items.Item(oform.DataBrowser.BrowseBy).Enabled = False
                End Select
                oform.Freeze(False)
                frozen = False
            End If
        Catch ex As Exception
            If frozen Then oform.Freeze(False)
            ' The message includes formType; the original error text is not kept.
            Throw New Exception("change form mode faild. --" & formType)
        End Try
    End Sub
    ''' <summary>
    ''' After a Choose From List selection, writes the first selected row into the data source
    ''' behind the item. For EditTexts this is the bound DB or user data source; for matrix cells it
    ''' is the DB row whose key column matches. With ChangeMode, a form in mode 1 is then switched
    ''' to update mode.
    ''' </summary>
    Public Shared Sub ChooseFormList_SetDataBindValue(ByVal pVal As SAPbouiCOM.ItemEvent, ByVal mtxKeyColumn As String, ByVal ChangeMode As Boolean)
        Try
            Dim ochoose As SAPbouiCOM.IChooseFromListEvent = pVal
            Dim oform As SAPbouiCOM.Form = SBOApp.Forms.Item(ochoose.FormUID)
            Dim ochl As SAPbouiCOM.ChooseFromList = oform.ChooseFromLists.Item(ochoose.ChooseFromListUID)
            Dim obj As Object
            Dim odbdatasource As SAPbouiCOM.DBDataSource
            ' The before-action phase and an empty selection do nothing; only the after-action
            ' event with at least one row is handled.
            If ochoose.BeforeAction Then
            Else
                Dim odatatable As SAPbouiCOM.DataTable = ochoose.SelectedObjects
                If odatatable Is Nothing Then

                Else
                    If odatatable.Rows.Count > 0 Then
                        If oform.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                            Dim otxt As SAPbouiCOM.EditText = oform.Items.Item(pVal.ItemUID).Specific
                            If Not otxt.DataBind.TableName = "" And Not otxt.DataBind.Alias = "" Then
                                odbdatasource = oform.DataSources.DBDataSources.Item(otxt.DataBind.TableName)
                                ' Only row 0 of the selection is used, read through the item's
                                ' ChooseFromListAlias column.
                                odbdatasource.SetValue(otxt.DataBind.Alias, odbdatasource.Offset, odatatable.GetValue(otxt.ChooseFromListAlias, 0))
                            ElseIf otxt.DataBind.TableName = "" And Not otxt.DataBind.Alias = "" Then
                                Dim ousData As SAPbouiCOM.UserDataSource = oform.DataSources.UserDataSources().Item(otxt.DataBind.Alias)
                                ousData.ValueEx = odatatable.GetValue(otxt.ChooseFromListAlias, 0)
                            Else
                                ' An EditText bound to neither a table nor an alias leaves the
                                ' method, which also skips the mode change.
                                Exit Sub
                            End If
                        End If

                        If oform.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                            Dim omtx As SAPbouiCOM.Matrix = oform.Items.Item(pVal.ItemUID).Specific
                            Dim ocol As SAPbouiCOM.Column = omtx.Columns.Item(pVal.ColUID)
                            If Not ocol.DataBind.Alias = "" And Not ocol.DataBind.TableName = "" Then
                                odbdatasource = oform.DataSources.DBDataSources.Item(ocol.DataBind.TableName)
                                ' mtxKeyColumn identifies the matrix row in the data source. Its
                                ' DataBind alias is the field searched, and its cell value at the
                                ' event row is the value looked for.
                                Dim KeyAlias As String = omtx.Columns.Item(mtxKeyColumn).DataBind.Alias
                                obj = Matrix.GetCellValue(omtx, mtxKeyColumn, pVal.Row)
                                ' A linear scan sets Offset to the first DB row whose key equals
                                ' the cell value. GetLineData and SetLineData then sync the matrix
                                ' row before and after the write, so the edit shows in the matrix.
                                ' If no row matches, nothing is written.
                                For i As Integer = 0 To odbdatasource.Size - 1
                                    If odbdatasource.GetValue(KeyAlias, i) = obj Then
                                        odbdatasource.Offset = i
                                        omtx.GetLineData(pVal.Row)
                                        odbdatasource.SetValue(ocol.DataBind.Alias, odbdatasource.Offset, odatatable.GetValue(ocol.ChooseFromListAlias, 0))
                                        omtx.SetLineData(pVal.Row)
                                        Exit For
                                    End If
                                Next i

                            ElseIf Not ocol.DataBind.Alias = "" And ocol.DataBind.TableName = "" Then
                            Else
                                Exit Sub
                            End If
                        End If

                        ' Reached after a successful write, or when the item is neither an
                        ' EditText nor a matrix, or when a matrix column is bound to a user data
                        ' source, which writes nothing.
                        If ChangeMode And oform.Mode = 1 Then
                            oform.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' All failures are rewrapped with the original message appended.
            Throw New Exception("ChooseFormList set databind value faild. " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Combine Form"

    ''' <summary>
    ''' '''''''''''Combine Form
    ''' </summary>
    ''' <param name="xDoc_BaseForm"></param>
    ''' <param name="ChildFormFile"></param>
    ''' <param name="rectangleUID"></param>
    ''' <remarks></remarks>
    Public Shared Sub CombineFormFile(ByVal xDoc_BaseForm As Xml.XmlDocument, ByVal ChildFormFile As String, rectangleUID As String)

        ' Loaded from ChildFormFile. Its nodes are imported into the base document, and the child
        ' document itself is edited only in memory.
        Dim xDoc_ChildForm As New Xml.XmlDocument


        Dim element, xNode As Xml.XmlElement
        Dim attribute As Xml.XmlAttribute
        Dim rect_top, rect_left As Integer
        Dim baseX, baseY As Integer   '当在子窗体（需要被合并的）所有控件的坐标都增加Rectangle_top的值时，控件和矩形框的位置重合了
        'so, 再把baseX ，baseY 加到控件的X,Y值上
        baseX = 10
        baseY = 5

        Try
            xDoc_ChildForm.Load(ChildFormFile)
            ' The rectangle uid is placed directly inside the XPath quotes, so it must not contain
            ' a single quote.
            xNode = xDoc_BaseForm.SelectSingleNode(String.Format("//item[@uid='{0}']", rectangleUID))
            If xNode Is Nothing Then
                Throw New Exception("矩形框Item未找到.")
            Else
                rect_left = CInt(xNode.GetAttribute("left"))
                rect_top = CInt(xNode.GetAttribute("top"))
            End If

            '第一段：拷贝子窗体的DataSources下面的：dbdatasources和userdatasources节点
            Dim nodeChild As Xml.XmlNode = xDoc_ChildForm.SelectSingleNode("//datasources/dbdatasources/action")
            ' Each DB data source of the child is copied under the base's dbdatasources action. If
            ' the base has no such action, SelectSingleNode returns Nothing, the append throws and
            ' the whole merge fails.
            If Not nodeChild Is Nothing Then
                For Each nd As Xml.XmlNode In nodeChild.ChildNodes
                    nd = xDoc_BaseForm.ImportNode(nd, True)
                    xDoc_BaseForm.SelectSingleNode("//datasources/dbdatasources/action").AppendChild(nd)
                Next
            End If

            ' User data sources are copied the same way and depend in the same way on the base's
            ' userdatasources action.
            nodeChild = xDoc_ChildForm.SelectSingleNode("//datasources/userdatasources/action")
            If Not nodeChild Is Nothing Then
                For Each nd As Xml.XmlNode In nodeChild.ChildNodes
                    nd = xDoc_BaseForm.ImportNode(nd, True)
                    xDoc_BaseForm.SelectSingleNode("//datasources/userdatasources/action").AppendChild(nd)
                Next
            End If

            '第二段：拷贝子窗体的DataTables节点，
            nodeChild = xDoc_ChildForm.SelectSingleNode("//datasources/DataTables")
            ' Unlike the data sources above, a missing DataTables node is created in the base,
            ' under its datasources element, on the first child table.
            If Not nodeChild Is Nothing Then
                Dim nodeparent As Xml.XmlNode
                For Each nd As Xml.XmlNode In nodeChild.ChildNodes
                    '第一次时，这个节点不存在，
                    If xDoc_BaseForm.SelectSingleNode("//datasources/DataTables") Is Nothing Then
                        '要先创建节点
                        nodeparent = xDoc_BaseForm.CreateNode(XmlNodeType.Element, "DataTables", Nothing)
                        nd = xDoc_BaseForm.ImportNode(nd, True)
                        nodeparent.AppendChild(nd)
                        xDoc_BaseForm.SelectSingleNode("//datasources").AppendChild(nodeparent)
                    Else
                        '第二次开始， DataTables节点已存在了，直接拷贝，
                        nd = xDoc_BaseForm.ImportNode(nd, True)
                        xDoc_BaseForm.SelectSingleNode("//datasources/DataTables").AppendChild(nd)
                    End If
                Next
                '第三段：拷贝子窗体中items下面的集合action, 
                '     要加的东西有：  1. ID ， 位置(都是相加)
            End If
            Dim sUid, sLinkTo As String   'sUid = uid
            Dim left, top As Integer
            Dim typeValue As String
            Dim formItemsList As XmlNodeList
            ' Only the action under the first items element of each form is merged.
            nodeChild = xDoc_ChildForm.SelectSingleNode("//form/items[1]/action")
            If Not nodeChild Is Nothing Then
                For Each nd As Xml.XmlElement In nodeChild.ChildNodes
                    sUid = nd.GetAttribute("uid")
                    sLinkTo = nd.GetAttribute("linkto")
                    ' The left and top attributes are converted to Integer, so a missing or
                    ' non-numeric value throws and aborts the merge.
                    left = nd.GetAttribute("left")
                    top = nd.GetAttribute("top")
                    typeValue = nd.GetAttribute("type")
                    ' Items "1" and "2" are not copied, so the base form keeps its own.
                    If sUid <> "1" And sUid <> "2" Then   'OK和Cancel我们不要拷到子窗体中
                        '2009-9-25 修正 左上坐标还有加左上坐标的
                        nd.SetAttribute("uid", rectangleUID & "_" & sUid)
                        nd.SetAttribute("left", CStr(left + rect_left + baseX))  '包括Rectangle的值
                        nd.SetAttribute("top", CStr(top + rect_top + baseY))

                        If sLinkTo <> "" Then
                            ' The link target gets the same prefix so links still point at the
                            ' renamed items.
                            nd.SetAttribute("linkto", rectangleUID & "_" & sLinkTo)
                        End If

                        ' For type 16 items, the first specific child's ChooseFromListUID gets the
                        ' prefix, matching the renamed entries in the fifth step.
                        If typeValue = "16" Then '如果是ChooseFromList,还有修改它的值
                            For Each element In nd.ChildNodes
                                If element.Name = "specific" Then
                                    For Each attribute In element.Attributes
                                        If attribute.Name = "ChooseFromListUID" Then
                                            element.SetAttribute("ChooseFromListUID", rectangleUID & "_" & attribute.Value)
                                            Exit For
                                        End If
                                    Next
                                    Exit For
                                End If
                            Next
                        ElseIf typeValue = "127" Then   '如果是一个Matrix???, 里面的FromList要修改
                            ' For type 127 items, each column's ChooseFromListUID is prefixed.
                            ' Attributes are scanned in document order, so a column whose type
                            ' attribute comes first and is neither 16 nor 116 is left unchanged.
                            formItemsList = nd.GetElementsByTagName("column")
                            For Each element In formItemsList
                                For Each attribute In element.Attributes
                                    If attribute.Name = "type" Then
                                        If attribute.Value <> "16" And attribute.Value <> "116" Then Exit For
                                    End If
                                    If attribute.Name = "ChooseFromListUID" Then  '换成rectangleUID就行了，
                                        element.SetAttribute("ChooseFromListUID", rectangleUID & "_" & attribute.Value)
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                        ' ImportNode creates a copy owned by the base document; the rewritten
                        ' child node itself is not moved.
                        nd = xDoc_BaseForm.ImportNode(nd, True)
                        xDoc_BaseForm.SelectSingleNode("//form/items[1]/action").AppendChild(nd)
                    End If
                Next
            End If
            '第四段：拷贝子窗体中groups下面的集合,同样uid加上rectangleUID
            nodeChild = xDoc_ChildForm.SelectSingleNode("//action[@type='group']")
            If Not nodeChild Is Nothing Then
                For Each nd As Xml.XmlElement In nodeChild.ChildNodes
                    nd = xDoc_BaseForm.ImportNode(nd, True)
                    ' Both lookups are evaluated. When the base has no group action or no second
                    ' items element, a new items element containing a group action is added to the
                    ' form for this node.
                    If xDoc_BaseForm.SelectSingleNode("//action[@type='group']") Is Nothing Or xDoc_BaseForm.SelectSingleNode("//form/items[2]") Is Nothing Then
                        Dim emParent As Xml.XmlNode
                        Dim emParent1 As Xml.XmlElement
                        emParent = xDoc_BaseForm.CreateNode(XmlNodeType.Element, "items", Nothing)
                        emParent1 = xDoc_BaseForm.CreateNode(XmlNodeType.Element, "action", Nothing)
                        emParent1.SetAttribute("type", "group")
                        ' Group entries get the same rectangleUID prefix as the items.
                        nd.SetAttribute("uid", rectangleUID & "_" & nd.GetAttribute("uid"))
                        emParent1.AppendChild(nd)
                        emParent.AppendChild(emParent1)
                        emParent = xDoc_BaseForm.ImportNode(emParent, True)
                        xDoc_BaseForm.SelectSingleNode("//form").AppendChild(emParent)
                    Else
                        nd.SetAttribute("uid", rectangleUID & "_" & nd.GetAttribute("uid"))
                        xDoc_BaseForm.SelectSingleNode("//action[@type='group']").AppendChild(nd)
                    End If
                Next
            End If
            '第五段：拷贝ChooseFromListCollection集合, 同上，加上uid = rectangleUID& "_" & uid
            nodeChild = xDoc_ChildForm.SelectSingleNode("//form/ChooseFromListCollection/action")
            If Not nodeChild Is Nothing Then
                For Each nd As Xml.XmlElement In nodeChild.ChildNodes
                    ' Entries whose UniqueID is "-1" are skipped; every other entry is copied with
                    ' the prefix.
                    If nd.GetAttribute("UniqueID") <> "-1" Then
                        nd = xDoc_BaseForm.ImportNode(nd, True)
                        nd.SetAttribute("UniqueID", rectangleUID & "_" & nd.GetAttribute("UniqueID"))
                        ' If the base has no ChooseFromListCollection action, an add action is
                        ' created to hold the entry. A base with no ChooseFromListCollection
                        ' element at all makes the append throw.
                        If (xDoc_BaseForm.SelectSingleNode("//form/ChooseFromListCollection/action")) Is Nothing Then
                            '要处理 <action type="add">, 要全部找位置，麻烦，还是创建一个ChooseFromListCollection节点一次性加到ChooseFromListCollection后面
                            Dim tempNode As Xml.XmlElement
                            tempNode = xDoc_BaseForm.CreateNode(XmlNodeType.Element, "action", Nothing)
                            tempNode.SetAttribute("type", "add")
                            tempNode.AppendChild(nd)
                            xDoc_BaseForm.SelectSingleNode("//form/ChooseFromListCollection").AppendChild(tempNode)
                        Else
                            xDoc_BaseForm.SelectSingleNode("//form/ChooseFromListCollection/action").AppendChild(nd)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' The parameter is ByVal, so clearing it does not affect the caller, whose document
            ' keeps any nodes already appended before the failure.
            xDoc_BaseForm = Nothing
            Throw New Exception("Merge Form failed." & ex.Message)
        End Try
    End Sub

#End Region
End Class
End Namespace
