/*
 * Converts objects to XML strings and back with XmlSerializer, for a type fixed by the generic
 * parameter. Serialization returns null on null input or on any error. Deserialization returns the
 * type's default value for empty input and otherwise lets parse errors propagate to the caller.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Text;
using System.IO;

namespace BoAddonBiz_FreightForwarder
{
    public class ObjectToXML<ObjectType>
    {
        /// <summary>
        /// 将对象序列化为XML字符串
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public string FromObjectToXML(ObjectType obj)
        {
            try
            {
                if (obj == null)
                { return null; }
                //创建XML序列化对象
                XmlSerializer xmlSerializer = new XmlSerializer(obj.GetType());
                //创建文本字符串
                StringBuilder sb = new StringBuilder();
                // StringWriter reports UTF-16 as its encoding, so the XML declaration in the
                // result names utf-16.
                StringWriter sw = new StringWriter(sb);
                //用xml序列化对象进行对象序列化
                xmlSerializer.Serialize(sw, obj);
                //获取序列化后对象存储到sb中的xml字符串
                string rs_xmlstring = sb.ToString();
                sw.Close();
                return rs_xmlstring;
            }
            catch (Exception)
            {
                // Every exception yields null, so callers cannot tell a failure from a null input.
                return null;
            }
        }


        /// <summary>
        /// 把XML字符串反序列化成对象
        /// </summary>
        /// <param name="s"> xml字符串</param>
        /// <returns></returns>
        public ObjectType FromXMLToObject(string s)
        {
            if ((s == "") || (s == null))
            {
                return default(ObjectType);
            }
            //创建文本数据流
            StringReader sr = new StringReader(s);
            // DTD processing is prohibited and no resolver is set, so input containing a DOCTYPE
            // throws instead of being parsed, and nothing external is fetched.
            XmlReaderSettings settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
            XmlReader xr = XmlReader.Create(sr, settings);
            //创建XML序列化对象
            XmlSerializer xmlSerializer = new XmlSerializer(typeof(ObjectType));
            object obj = xmlSerializer.Deserialize(xr);
            //将反序列化后的对象按类型还原
            ObjectType rs_objct = (ObjectType)obj;
            return rs_objct;
        }
    }
}
