/*
 * Lets the current user pick, for one user-defined object, which fields can be searched and
 * displayed. It stores that choice in the PELVIVIO_FIND header table and the PELVIVIO_FIND1 line
 * table, and can generate a condition form from it. InitializeForm fills the shared oFind from the
 * user's saved rows or, when there are none, from the object's table metadata, adding UFD1 valid
 * values as Enum alternates. It then either binds the list to the grid or builds the condition
 * form straight away. UIChanged copies checkbox edits from the grid into oFind, and Save writes
 * oFind back inside a company transaction.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    partial class B1Form_ObjectFind : SAPBoAddon.B1Form
    {
        /// <summary>
        /// Aborted by Save once the transaction has been committed.
        /// </summary>
        Thread thread;

        /// <summary>
        /// Field configuration for the object being edited. InitializeForm creates it and UIChanged
        /// and Save read it, so both depend on InitializeForm having run first.
        /// </summary>
        ObjectFind oFind;

        protected override bool BeforeSaveCheckFormData()
        {
            // No extra validation, so every save check passes.
            return true;
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
            
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            // Form type and layout file that this form is registered and loaded with.
            base.FormSetting.FormType = "PELVIVIO_Find";
			base.FormSetting.FormFileName = "PELVIVIO_FindForm.srf";
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            // The object code arrives as the form key, and every query below filters on it after
            // its quotes are escaped.
            string ObjectCode = InitPar.KeyValue;

            SAPbobsCOM.Recordset rs = default(SAPbobsCOM.Recordset);

            string sql = string.Empty;
            SAPbouiCOM.Grid grd = default(SAPbouiCOM.Grid);
            SAPbouiCOM.DataTable dataTable = null;

            bool IsNew = false;

            // The DataTable named dt holds the query result, which is used both to build oFind and
            // to feed the grid.
            dataTable = CurrentFormEx.DataSources.DataTables.Add("dt");

            grd = CurrentFormEx.Items.Item("Grid").Specific;
            rs = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // Counts the saved line rows for this user and object. Because of the inner join, a
            // header with no lines counts as zero and falls through to the metadata branch.
            sql = @"SELECT COUNT('A')
                                    FROM [@PELVIVIO_FIND] T0
	                                    INNER JOIN [@PELVIVIO_FIND1] T1 ON T0.DocEntry = T1.DocEntry
                                    Where T0.U_UserCode = '" +
                                            SBOCompany.UserSignature.ToString() +
                                            @"' And T0.U_ObjectCode = '" + SqlText(ObjectCode) + @"'";
            rs.DoQuery(sql);

            if (rs.Fields.Item(0).Value > 0)
            {
                // A saved configuration exists, so it is reloaded with the same column order the
                // metadata query produces, and the grid column indexes below fit either branch.
                // {0} is filled by the string.Format further down.
                sql = @"SELECT T1.U_TableName TableName,T1.U_Field Field,T1.U_FieldName FieldName,T1.U_IsFind IsFind,T1.U_IsDisplay IsDisplay,T1.U_Alias Alias,U_DataType DataType,U_SizeId SizeID,T1.U_IsMaster Master
                            FROM [@PELVIVIO_FIND] T0
	                            INNER JOIN [@PELVIVIO_FIND1] T1 ON T0.DocEntry = T1.DocEntry
                            Where T0.U_UserCode = '" +
                                    SBOCompany.UserSignature.ToString() +
                                    @"' And T0.U_ObjectCode = '{0}'";
                // Set when a saved configuration was found. Together with parObject it decides
                // whether the condition form opens directly.
                IsNew = true;
            }
            else
            {
                // With no saved configuration, one is built from metadata. #Table1 holds a
                // DocEntry row plus each master-table user field, and #Table2 holds each
                // child-table (UDO1) field marked with Master 'N'. Fields of type M are left out,
                // every flag starts as 'N', and master rows come before child rows.
                sql = @"
                                SELECT * 
                                INTO #Table1
                                FROM (
                                    SELECT top 1 '[@'+T0.TableName+']' TableName,'DocEntry' Field,'流水号' FieldName,Cast('N' as char(1)) IsFind,Cast('N' as char(1)) IsDisplay,T0.TableName + '.DocEntry' Alias,'A' DataType,8 SizeID,'Y' Master
                                    FROM OUDO T0
                                        INNER JOIN CUFD T2 ON ('@'+T0.TableName) = T2.TableID
                                    Where Not T2.TypeID in ('M') And T0.Code = '{0}' 
                                    UNION ALL
                                    SELECT '[@'+T0.TableName+']' TableName,'U_'+T2.AliasID Field,T2.Descr FieldName,Cast('N' as char(1)) IsFind,Cast('N' as char(1)) IsDisplay,T0.TableName + '.' + T2.AliasID Alias,T2.TypeID DataType,T2.SizeID,'Y' Master
                                    FROM OUDO T0
                                        INNER JOIN CUFD T2 ON ('@'+T0.TableName) = T2.TableID
                                    Where Not T2.TypeID in ('M') And T0.Code = '{0}' 
                                ) T0
                                Order By T0.TableName,T0.Field     

                                SELECT '[@'+T1.TableName+']' TableName,'U_'+T2.AliasID Field,T2.Descr FieldName,Cast('N' as char(1)) IsFind,Cast('N' as char(1)) IsDisplay,T1.TableName + '.' + T2.AliasID Alias,T2.TypeID DataType,T2.SizeID,'N' Master
                                Into #Table2
                                FROM OUDO T0
	                                INNER JOIN UDO1 T1 ON T0.Code = T1.Code
	                                INNER JOIN CUFD T2 ON ('@' + T1.TableName) = T2.TableID
                                Where Not T2.TypeID in ('M') And T0.Code = '{0}' 
                                Order By TableName, Field
           
                                SELECT * FROM #Table1
                                UNION ALL
                                SELECT * FROM #Table2   "
                    ;
            }

            // The same escaped object code fills every {0} in whichever query was chosen.
            dataTable.ExecuteQuery(string.Format(sql, SqlText(ObjectCode)));

            oFind = new ObjectFind();
            oFind.ObjectCode = InitPar.KeyValue;

            // One ObjectFindLine is built per result row. Values are trimmed because char columns
            // can come back padded.
            for (int i = 0; i < dataTable.Rows.Count; i++)
            {
                ObjectFindLine line = oFind.Lines.Add();
                line.TableName = dataTable.GetValue("TableName", i).ToString().Trim();
                line.Field = dataTable.GetValue("Field", i).ToString().Trim();
                line.FieldName = dataTable.GetValue("FieldName", i).ToString().Trim();
                line.Alias = dataTable.GetValue("Alias", i).ToString().Trim();
                line.Master = dataTable.GetValue("Master", i).ToString().Trim() == "Y";

                // Kept as the letter code so that the valid-value check below can override it
                // before the mapping.
                string DataType = dataTable.GetValue("DataType", i).ToString().Trim();
                int size = dataTable.GetValue("SizeID", i);

                // Looks up the fixed valid values defined for this field in UFD1.
                sql =
                    @"	SELECT T1.IndexID,T1.FldValue,T1.Descr 
	                            FROM CUFD T0
		                            INNER JOIN UFD1 T1 ON T0.TableID = T1.TableID And T0.FieldID = T1.FieldID
	                            Where T0.TableID = '{0}' And T0.AliasID = '{1}'";

                // Strips the surrounding brackets from the table name and the first two characters
                // from the field to match CUFD's TableID and AliasID. For example, '[@ABC]' and
                // 'U_Color' become '@ABC' and 'Color'.
                rs.DoQuery(string.Format(sql, SqlText(line.TableName.Substring(1, line.TableName.Length - 2)), SqlText(line.Field.Substring(2, line.Field.Length - 2))));

                // Any valid value turns the field into an Enum and forces the code to C, so none
                // of the mappings below overwrite it. Each value becomes an alternate for the
                // combo box in the condition form.
                for (int j = 0; j < rs.RecordCount; j++)
                {
                    DataType = "C";
                    line.DataType = FieldDataType.Enum;

                    FieldAlternate alternate = line.Alternates.Add();
                    alternate.Index = rs.Fields.Item("IndexID").Value;
                    alternate.Value = rs.Fields.Item("FldValue").Value;
                    alternate.Descr = rs.Fields.Item("Descr").Value;
                    rs.MoveNext();
                }

                // Letter codes map to types: B to Int, A to String unless the size is 1, and D to
                // DateTime. Codes that match none of these leave DataType unchanged.
                // InsertChildTable writes the reverse codes, so saved rows read back the same way.
                if (DataType == "B")
                    line.DataType = FieldDataType.Int;
                if (DataType == "A" && size != 1)
                    line.DataType = FieldDataType.String;
                if (DataType == "D")
                    line.DataType = FieldDataType.DateTime;
                line.SizeId = size;


                line.IsFind = dataTable.GetValue("IsFind", i).ToString().Trim() == "Y";
                line.IsDisplay = dataTable.GetValue("IsDisplay", i).ToString().Trim() == "Y";
            }

            // With a saved configuration and a false parObject, the settings grid is skipped. The
            // active form is closed, the condition form is generated and oFind is handed to
            // B1Form_ConditionForm.
            if (IsNew && !(bool)InitPar.parObject)
            {
                SBOApp.Forms.ActiveForm.Close();
                CreateFindForm(oFind.Lines.Tables, oFind.Lines.Wherefields);
                B1Form_ConditionForm.Find = oFind;
                return;
            }

            // Grid columns follow the SELECT order. Columns 0-2 (TableName, Field, FieldName) stay
            // read-only, 3-4 (IsFind, IsDisplay) become checkboxes, and 5-8 (Alias, DataType,
            // SizeID, Master) are hidden.
            grd.DataTable = dataTable;

            grd.Columns.Item(0).Editable = false;
            grd.Columns.Item(1).Editable = false;
            grd.Columns.Item(2).Editable = false;
            grd.Columns.Item(3).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox;
            grd.Columns.Item(4).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox;
            grd.Columns.Item(5).Visible = false;
            grd.Columns.Item(6).Visible = false;
            grd.Columns.Item(7).Visible = false;
            grd.Columns.Item(8).Visible = false;
        }

        public B1Form_ObjectFind()
        {
            // Routes this form's item events to its item-event handler.
            this.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_ObjectFind_frm_ItemEvent);
        }

        /// <summary>
        /// UI 值改变
        /// </summary>
        private void UIChanged(string ItemUID, string ColUID = null, int row = -1)
        {
            // Only checkbox columns are handled. For those, the row's TableName and Field locate
            // the ObjectFindLine, and the cell value is copied into it.
            dynamic v = null;
            SAPbouiCOM.Grid grd = CurrentFormEx.Items.Item(ItemUID).Specific;

            string TabName = "";
            string Field = "";
            if (grd.Columns.Item(ColUID).Type == SAPbouiCOM.BoGridColumnType.gct_CheckBox)
            {
                TabName = grd.DataTable.GetValue("TableName", row).ToString().Trim();
                Field = grd.DataTable.GetValue("Field", row).ToString().Trim();
                v = grd.DataTable.GetValue(ColUID, row);
            }
            else
            {
                return ;
            }

            ObjectFindLine line = oFind.GetObjectFindLine(TabName, Field);

            // The column UID is used as the property name, which works for IsFind and IsDisplay
            // because ObjectFindLine has properties with those names. The cell holds 'Y' or 'N',
            // and only 'Y' is stored as true.
            System.Reflection.PropertyInfo pi = line.GetType().GetProperty(ColUID);
            pi.SetValue(line, v == "Y", null);
        }

        /// <summary>
        /// 创建查询窗体
        /// </summary>
        void CreateFindForm(ObjectFindLines.tables tables, ObjectFindLines.wherefields fields)
        {
            // Reads the template from the Form folder beside the executable. The generated
            // AVA_ConditionForm.srf and a temporary template.txt are written to the same folder.
            string fileName = System.Windows.Forms.Application.StartupPath + "\\Form\\TemplateForm.srf";
            // Base form sizes. Each where field adds 16 to both, giving one row per field.
            int clientheight = 80;
            int height = 107;

            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.Load(fileName);

            // These four template items are reused for every row. SetNode changes them in place,
            // so each row's XML is captured as a string at the moment it is written.
            System.Xml.XmlNode lblName_ = doc.SelectSingleNode(@"//item[@uid='lblName_']");
            System.Xml.XmlNode txt1_ = doc.SelectSingleNode(@"//item[@uid='txt1_']");
            System.Xml.XmlNode lblTo_ = doc.SelectSingleNode(@"//item[@uid='lblTo_']");
            System.Xml.XmlNode txt2_ = doc.SelectSingleNode(@"//item[@uid='txt2_']");

            // Item XML is collected in a text file. The template items whose type is 4 are written
            // first and kept unchanged, followed by the generated rows.
            System.IO.StreamWriter sw = System.IO.File.CreateText(System.IO.Path.GetDirectoryName(fileName) + @"\template.txt");
            foreach (System.Xml.XmlNode node in doc.SelectNodes(@"//item[@type='4']"))
            {
                sw.WriteLine(node.OuterXml);
            }

            // Each field gets a label, then a combo box for Enum fields or a text box otherwise,
            // bound to the user data source F_<Key>. A field with count 2 also gets a 'to' label
            // and a second text box bound to T_<Key>, both placed on the first box's row.
            foreach (ObjectFindLines.wherefield item in fields)
            {
                height += 16;
                clientheight += 16;
                sw.WriteLine(SetlblName(lblName_, item.alias));
                if (item.DataType == FieldDataType.Enum)
                {
                    sw.WriteLine(SetCmb(txt1_, "F_" + item.Key, item.alternates));
                }
                else
                {
                    sw.WriteLine(SetTxt(txt1_, "F_" + item.Key));
                }

                SetUserDataSource(doc, "F_" + item.Key, item.DataType, item.size.ToString());

                if (item.count == 2)
                {
                    // lblTo_ takes txt1_'s top, which SetTxt or SetCmb has just moved to this row.
                    sw.WriteLine(SetNode(lblTo_, txt1_.Attributes["top"].Value));
                    sw.WriteLine(SetTxt(txt2_, "T_" + item.Key, txt1_.Attributes["top"].Value));
                    SetUserDataSource(doc, "T_" + item.Key, item.DataType, item.size.ToString());
                }

            }
            sw.Flush();
            sw.Close();
            sw.Dispose();

            // Removes every item under the add action, including the original templates, and then
            // appends the collected XML in their place.
            System.Xml.XmlNode node2 = doc.SelectSingleNode(@"//items/action");
            foreach (System.Xml.XmlNode node in doc.SelectNodes(@"//items/action[@type='add']/item").Cast<System.Xml.XmlNode>().ToList())
            {
                node2.RemoveChild(node);
            }

            System.IO.StreamReader sr = new System.IO.StreamReader(System.IO.Path.GetDirectoryName(fileName) + @"\template.txt");
            node2.InnerXml += sr.ReadToEnd();
            sr.Close();
            sr.Dispose();

            // The temporary file only carries the XML across that removal.
            System.IO.File.Delete(System.IO.Path.GetDirectoryName(fileName) + @"\template.txt");

            fileName = System.IO.Path.GetDirectoryName(fileName) + @"\AVA_ConditionForm.srf";

            // The form is found by its title, so the template must keep that title. The heights
            // grow from 80 and 107 by 16 per field.
            doc.SelectSingleNode(@"//form[@title='查询条件']").Attributes["client_height"].Value = clientheight.ToString();
            doc.SelectSingleNode(@"//form[@title='查询条件']").Attributes["height"].Value = height.ToString();

            doc.Save(fileName);

            // Loads the generated file into the running application.
            SAPBoAddon.B1Assistant.Form.LoadToSBOApplciation(fileName, "", true, -1);
        }

        string SetNode(System.Xml.XmlNode Node, string top = null)
        {
            // Advances a template item to the next row. A uid still ending in '_' is being used
            // for the first time, so it gets suffix 1 and keeps its top. Later uses increment the
            // number after '_' and move the item down 16; for example, txt1_1 at top 20 becomes
            // txt1_2 at top 36. A top passed in overrides the computed one.
            if (Node.Attributes["uid"].Value.Substring(Node.Attributes["uid"].Value.Length - 1, 1) == "_")
            {
                Node.Attributes["uid"].Value += "1";
            }
            else
            {
                string s = Node.Attributes["uid"].Value;
                s = s.Substring(0, s.IndexOf("_") + 1) + (int.Parse(s.Substring(s.IndexOf("_") + 1, s.Length - (s.IndexOf("_") + 1))) + 1).ToString();

                Node.Attributes["uid"].Value = s;
                Node.Attributes["top"].Value = (decimal.Parse(Node.Attributes["top"].Value) + 16).ToString();
            }

            if (!string.IsNullOrEmpty(top))
            {
                Node.Attributes["top"].Value = top;
            }

            return Node.OuterXml;
        }

        string SetlblName(System.Xml.XmlNode lblName, string Name)
        {
            // Moves the label template to the next row and sets its caption to the field alias.
            SetNode(lblName);
            lblName.SelectSingleNode("specific").Attributes["caption"].Value = Name;
            return lblName.OuterXml;
        }

        string SetTxt(System.Xml.XmlNode Txt, string FieldName, string top = null)
        {
            // Advances the text template, or places it at the given top, and binds it to the user
            // data source named FieldName.
            SetNode(Txt, top);
            Txt.SelectSingleNode("specific/databind").Attributes["databound"].Value = "1";
            Txt.SelectSingleNode("specific/databind").Attributes["alias"].Value = FieldName;
            return Txt.OuterXml;
        }

        string SetCmb(System.Xml.XmlNode cmb, string FieldName, FieldAlternates Alternates, string top = null)
        {
            // Turns the shared txt1_ template into a combo for one snapshot: type 113 with
            // descriptions shown and bound to FieldName. Its valid values are XML-escaped.
            SetNode(cmb, top);
            cmb.Attributes["type"].Value = "113";
            cmb.Attributes["disp_desc"].Value = "1";
            cmb.SelectSingleNode("specific/databind").Attributes["databound"].Value = "1";
            cmb.SelectSingleNode("specific/databind").Attributes["alias"].Value = FieldName;

            cmb.SelectSingleNode("specific").InnerXml += "<ValidValues><action type=\"add\"></action></ValidValues>";

            // The list always starts with an empty value and description, followed by one entry
            // per alternate.
            cmb.SelectSingleNode("specific/ValidValues/action").InnerXml = @"<ValidValue value="""" description="""" />";
            foreach (FieldAlternate item in Alternates)
            {
                System.Xml.XmlNode n = cmb.SelectSingleNode("specific/ValidValues/action");
                string s = n.InnerXml;
                n.InnerXml = s + @"<ValidValue value=""" + System.Security.SecurityElement.Escape(item.Value) + @""" description=""" + System.Security.SecurityElement.Escape(item.Descr) + @""" />";
            }

            // The combo XML is captured here. The template is then restored to type 16 without
            // ValidValues, so later fields that use txt1_ as a text box are unaffected.
            string str = cmb.OuterXml;

            cmb.Attributes["type"].Value = "16";
            cmb.Attributes["disp_desc"].Value = "0";
            System.Xml.XmlNode node = cmb.SelectSingleNode("specific/ValidValues");
            cmb.SelectSingleNode("specific").RemoveChild(node);
            return str;
        }

        void SetUserDataSource(System.Xml.XmlDocument node, string FieldName, FieldDataType DataType, string size)
        {
            // Declares the user data source a bound item needs, sized by the field's SizeId.
            // String and Enum use type 9, Int uses 2 and DateTime uses 10. Any other DataType adds
            // nothing.
            switch (DataType)
            {
                case FieldDataType.String:
                    System.Xml.XmlNode n = node.SelectSingleNode("//userdatasources/action[@type='add']");
                    string s = n.InnerXml;
                    n.InnerXml = s + @"<datasource uid=""" + FieldName + @""" type=""9"" size=""" + size + @""" />";
                    break;
                case FieldDataType.Int:
                    System.Xml.XmlNode n2 = node.SelectSingleNode("//userdatasources/action[@type='add']");
                    string s2 = n2.InnerXml;
                    n2.InnerXml = s2 + @"<datasource uid=""" + FieldName + @""" type=""2"" size=""" + size + @""" />";
                    break;
                case FieldDataType.DateTime:
                    System.Xml.XmlNode n3 = node.SelectSingleNode("//userdatasources/action[@type='add']");
                    string s3 = n3.InnerXml;
                    n3.InnerXml = s3 + @"<datasource uid=""" + FieldName + @""" type=""10"" size=""" + size + @""" />";
                    break;
                case FieldDataType.Enum:
                    System.Xml.XmlNode n4 = node.SelectSingleNode("//userdatasources/action[@type='add']");
                    string s4 = n4.InnerXml;
                    n4.InnerXml = s4 + @"<datasource uid=""" + FieldName + @""" type=""9"" size=""" + size + @""" />";
                    break;
                default:
                    break;
            }
        }

        void Save()
        {
            string sql;

            try
            {
                SAPbobsCOM.Recordset rs = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);

                // Joins an open transaction if there is one and otherwise starts one, so all
                // header and line writes commit or roll back together.
                if (!SBOCompany.InTransaction)
                {
                    SBOCompany.StartTransaction();
                }

                // Looks for this user's header row for the object. Unlike InitializeForm, this
                // check looks at the header alone.
                sql = @"SELECT COUNT('A') FROM [@PELVIVIO_FIND] Where U_UserCode = '" +
                                        SBOCompany.UserSignature.ToString() +
                                        @"' And U_ObjectCode = '" + SqlText(oFind.ObjectCode) + @"'";
                rs.DoQuery(sql);

                if (rs.Fields.Item(0).Value > 0)
                {
                    sql = @"SELECT DocEntry FROM [@PELVIVIO_FIND] Where U_UserCode = '" +
                                        SBOCompany.UserSignature.ToString() +
                                        @"' And U_ObjectCode = '" + SqlText(oFind.ObjectCode) + @"'";
                    rs.DoQuery(sql);
                    int DocEntry = rs.Fields.Item("DocEntry").Value;

                    // For an existing header, each line is matched by table name and field.
                    // Matches get their flags updated, and other lines are appended after the
                    // current highest LineId.
                    foreach (ObjectFindLine item in this.oFind.Lines)
                    {
                        sql = @"SELECT COUNT('A') FROM [@PELVIVIO_FIND1] Where U_TableName = '" + SqlText(item.TableName) + @"' And U_Field = '" +
                                        SqlText(item.Field) + @"' And DocEntry = " + DocEntry;

                        rs.DoQuery(sql);

                        if (rs.Fields.Item(0).Value > 0)
                        {
                            // Only IsFind, IsDisplay and IsMaster are updated. Name, alias, type
                            // and size stay as first stored.
                            sql = @"UPDATE [@PELVIVIO_FIND1] SET U_IsFind = '{0}',U_IsDisplay = '{1}',U_IsMaster = '{2}' Where U_TableName = '{3}' And U_Field = '{4}' And DocEntry = {5}";
                            rs.DoQuery(
                                string.Format(sql, item.IsFind ? "Y" : "N", item.IsDisplay ? "Y" : "N", item.Master ? "Y" : "N", SqlText(item.TableName), SqlText(item.Field), DocEntry)
                            );
                        }
                        else
                        {
                            sql = @"SELECT Max(LineId)+1 LineId FROM [@PELVIVIO_FIND1] Where DocEntry = " + DocEntry;
                            rs.DoQuery(sql);
                            int LineId = rs.Fields.Item("LineId").Value;

                            InsertChildTable(rs, item, DocEntry, LineId);
                        }
                    }
                }
                else
                {
                    // For a new header, DocEntry comes from ONNM's AutoKey for PELVIVIO_Find and
                    // lines are numbered from 1. AutoKey is then advanced by one, inside the same
                    // transaction, so the next header gets a new key.
                    sql = @"SELECT AutoKey FROM ONNM Where ObjectCode = 'PELVIVIO_Find'";
                    rs.DoQuery(sql);
                    int DocEntry = rs.Fields.Item("AutoKey").Value;

                    sql = @"INSERT INTO [@PELVIVIO_FIND] (DocEntry,Object,U_UserCode,U_ObjectCode,U_ObjectName) Values ({0},'{1}','{2}','{3}','{4}')";
                    rs.DoQuery(
                        string.Format(sql, DocEntry, "PELVIVIO_Find", SBOCompany.UserSignature.ToString(), SqlText(oFind.ObjectCode), SqlText(oFind.ObjectName))
                    );

                    int LineId = 1;
                    foreach (ObjectFindLine item in this.oFind.Lines)
                    {
                        InsertChildTable(rs, item, DocEntry, LineId);
                        LineId++;
                    }

                    sql = @"UPDATE ONNM SET AutoKey = " + (DocEntry + 1).ToString() + " Where ObjectCode = 'PELVIVIO_Find'";
                    rs.DoQuery(sql);
                }

                // Commits only if a transaction is still open at this point.
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit);
                }

                thread.Abort();
            }
            catch (Exception ex)
            {
                // Any failure rolls back every write made above and rethrows to the caller.
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack);
                }
                throw (ex);
            }
        }

        void InsertChildTable(SAPbobsCOM.Recordset rs, ObjectFindLine line, int DocEntry, int LineId)
        {
            // Inserts one PELVIVIO_FIND1 row. The type is stored as the letter code InitializeForm
            // reads back: Int as B, String as A, DateTime as D and Enum as C, with an empty string
            // for any other type. Text values are quote-escaped, while DocEntry, LineId and SizeId
            // are integers written unquoted.
            string sql = @"INSERT INTO [@PELVIVIO_FIND1] (DocEntry,LineId,U_TableName,U_Field,U_FieldName,U_Alias,U_IsFind,U_IsDisplay,U_IsMaster,U_DataType,U_SizeId) Values ({0},{1},'{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}',{10})";

            string U_DataType = string.Empty;
            switch (line.DataType)
            {
                case FieldDataType.Int:
                    U_DataType = "B";
                    break;
                case FieldDataType.String:
                    U_DataType = "A";
                    break;
                case FieldDataType.DateTime:
                    U_DataType = "D";
                    break;
                case FieldDataType.Enum:
                    U_DataType = "C";
                    break;
            }

            rs.DoQuery(
                                string.Format(sql
                                    , DocEntry
                                    , LineId
                                    , SqlText(line.TableName)
                                    , SqlText(line.Field)
                                    , SqlText(line.FieldName)
                                    , SqlText(line.Alias)
                                    , line.IsFind ? "Y" : "N"
                                    , line.IsDisplay ? "Y" : "N"
                                    , line.Master ? "Y" : "N"
                                    , U_DataType
                                    , line.SizeId
                                )
                            );
        }

        static string SqlText(string value)
        {
            // Doubles single quotes so a value can sit inside a quoted SQL literal; for example,
            // a'b becomes a''b. Null stays null, which string.Format and concatenation write as an
            // empty string.
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
