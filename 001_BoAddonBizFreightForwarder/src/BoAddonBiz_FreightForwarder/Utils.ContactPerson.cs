/*
 * Looks up a business partner's default contact person in the SAP Business One database and
 * returns that contact's details as an object. The result carries empty strings when no matching
 * contact exists.
 */
using System;
using System.Linq;
using SAPbobsCOM;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        public static object GetDefaultContractPerson(SAPbobsCOM.Company company, string cardcode)
        {
            Recordset rs = company.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Picks the OCPR contact whose Name equals the partner's OCRD CntctPrsn field. Single
            // quotes are doubled, and a null card code becomes an empty string.
            string sql = string.Format("select CntctCode,Name, Cellolar,t0.Fax,t0.E_MailL,t0.Address,T0.Tel1,T0.Tel2  from OCPR t0 inner join OCRD t1 on t0.CardCode = t1.CardCode and t0.Name = t1.CntctPrsn and t1.CardCode = '{0}'", (cardcode ?? string.Empty).Replace("'", "''"));
            rs.DoQuery(sql);
            string cnt_code = string.Empty;
            string contact_name = string.Empty;
            string contact_mobile = string.Empty;
            string contact_fax = string.Empty;
            string contact_email = string.Empty;
            string contact_address = string.Empty;
            string contact_person = string.Empty;
            string contact_tel = string.Empty;
            string contact_tel2 = string.Empty;
            string contact_tel_to_display = string.Empty;
            // Only the first row is read. With no rows, every field stays empty.
            if (rs.RecordCount > 0)
            {
                cnt_code = rs.Fields.Item("CntctCode").Value.ToString().Trim();
                contact_name = rs.Fields.Item("Name").Value.ToString().Trim();
                contact_mobile = rs.Fields.Item("Cellolar").Value.ToString().Trim();
                contact_fax = rs.Fields.Item("Fax").Value.ToString().Trim();
                contact_email = rs.Fields.Item("E_MailL").Value.ToString().Trim();
                contact_address = rs.Fields.Item("Address").Value.ToString().Trim();
                // S_ContactPerson and S_ContactName both come from the same Name column.
                contact_person = rs.Fields.Item("Name").Value.ToString().Trim();
                contact_tel = rs.Fields.Item("Tel1").Value.ToString().Trim();
                contact_tel2 = rs.Fields.Item("Tel2").Value.ToString().Trim();
            }
            // Falls back from Tel1 to Tel2, then to mobile. For example, Tel1 "" and Tel2 "555"
            // give "555"; if both are empty and mobile is "900", S_Tel is "900".
            contact_tel_to_display = string.IsNullOrEmpty(contact_tel) ? contact_tel2 : contact_tel;
            if (string.IsNullOrEmpty(contact_tel_to_display)) contact_tel_to_display = contact_mobile;

            // An anonymous type is returned as object, so callers need dynamic or reflection to
            // read it. Tel and Tel2 keep the raw values.
            return new
            {
                S_ContactCode = cnt_code,
                S_ContactName = contact_name,
                S_ContactPerson = contact_person,
                S_Tel = contact_tel_to_display,
                S_Fax = contact_fax,
                S_Email = contact_email,
                S_Address = contact_address,
                Tel = contact_tel,
                Tel2 = contact_tel2
            };
        }
    }
}
