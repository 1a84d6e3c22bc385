/*
 * Reads key/value text from .resx files under the add-on's Resource folder and converts string
 * dictionaries to and from XML. Message and config lookups prefix the key with the calling form's
 * class name, scan the file entry by entry, and return the first match or throw when none matches.
 * The dictionary methods go through ObjectToXML using an array of KeyValue pairs. One shared
 * instance is reached through GetInstance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Resources;
using System.Windows.Forms;
using System.Xml.Serialization;
using SAPbobsCOM;
using SAPBoAddon;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    public sealed class B1ResourceManager
    {
        /// <summary>
        /// 获取消息语言文本
        /// </summary>
        /// <param name="form">窗体</param>
        /// <param name="Language">枚举类型SAPbouiCOM.BoLanguages,当前语言</param>
        /// <param name="key">消息键，窗体类型名称_消息键名称</param>
        /// <returns>语言文本</returns>
        public string GetMessageFormat(B1Form form, BoLanguages Language, string key)
        {
            // The path is built from the add-on's startup folder, not the current working
            // directory.
            var resxfilename = string.Format("{0}\\Resource\\{1}_Message.resx", System.Windows.Forms.Application.StartupPath, Language);
            // Example: for a B1Form_SurverResult form and key "Save", the entry looked up is
            // "B1Form_SurverResult_Save".
            var keyname = string.Format("{0}_{1}", form.GetType().Name, key);
            // The file is reopened and scanned linearly on every call; nothing is cached between
            // calls.
            using (ResXResourceReader reader = new ResXResourceReader(resxfilename))
            {
                foreach (DictionaryEntry item in reader)
                {
                    
                    if (item.Key.ToString() == keyname)
                    {
                        // A value that is not a string comes back as null through the as cast.
                        return (item.Value as string);
                    }
                }

            }
            // Reaching this line means no entry matched the prefixed key.
            throw new Exception(string.Format("资源文件“{0}”中不能找到键“{1}”的值", resxfilename, keyname));
        }
        /// <summary>
        /// 获取程序配置文件中指定值
        /// </summary>
        /// <param name="form">窗体</param>
        /// <param name="key">键名</param>
        /// <returns></returns>
        public string GetConfig(B1Form form, string key)
        {
            // Config keys use the same form-name prefix but come from one Config.resx shared by
            // all languages.
            var resxfilename = string.Format("{0}\\Resource\\Config.resx", System.Windows.Forms.Application.StartupPath);
            var keyname = string.Format("{0}_{1}", form.GetType().Name, key);
            using (ResXResourceReader reader = new ResXResourceReader(resxfilename))
            {
                foreach (DictionaryEntry item in reader)
                {

                    if (item.Key.ToString() == keyname)
                    {
                        return (item.Value as string);
                    }
                }

            }
            // The message names only "Config.resx", not the full path that was opened.
            throw new Exception(string.Format("资源文件“{0}”中不能找到键“{1}”的值", "Config.resx", keyname));
        }

        /// <summary>
        /// 通过资源文件读取成一个字典
        /// </summary>
        public Dictionary<string, string> GetResourceKeyValues(string resxname)
        {
            // Every entry of the named file is copied, with keys and values turned into strings by
            // ToString.
            Dictionary<string, string> dict = new Dictionary<string, string>();
            //Resource文件夹下的文件
            using (ResXResourceReader reader = new ResXResourceReader(string.Format("{0}\\Resource\\{1}.resx", System.Windows.Forms.Application.StartupPath, resxname)))
            {
                foreach (DictionaryEntry item in reader)
                {
                    // Dictionary.Add throws ArgumentException if the key is already present.
                    dict.Add(item.Key.ToString(), item.Value.ToString());
                }
            }

            return dict;
        }

        /// <summary>
        /// 序列化一个字典
        /// </summary>
        public string SerializeDictionary(Dictionary<string, string> dic)
        {
            // Each pair becomes a KeyValue because XmlSerializer cannot serialize a Dictionary
            // directly.
            List<KeyValue> keyvalueList = new List<KeyValue>();
            foreach (KeyValuePair<string, string> item in dic)
            {
                keyvalueList.Add(new KeyValue { Key = item.Key, Value = item.Value });
            }
            // ObjectToXML returns null when serialization fails, and that null is returned
            // unchanged.
            string xml = new ObjectToXML<KeyValue[]>().FromObjectToXML(keyvalueList.ToArray());
            return xml;
        }

        /// <summary>
        /// 反序列化xml成一个字典
        /// </summary>
        public Dictionary<string, string> DeserializeDictionary(string xml)
        {
            Dictionary<string, string> dict = new Dictionary<string, string>();
            KeyValue[] kvs = new ObjectToXML<KeyValue[]>().FromXMLToObject(xml);
            // Null or empty input makes FromXMLToObject return null, which yields an empty
            // dictionary here.
            if (kvs == null)
            {
                return dict;
            }
            for (int i = 0; i < kvs.Length; i++)
            {
                // A repeated key in the XML throws ArgumentException at this Add.
                dict.Add(kvs[i].Key, kvs[i].Value);
            }
            return dict;
        }

        #region 单例模式

        /// <summary>
        /// Private, so the only instance is the one created by Nested.
        /// </summary>
        private B1ResourceManager()
        {
        }

        public static B1ResourceManager GetInstance()
        {
            return Nested.instance;
        }
        /// <summary>
        /// 通过创建Nested嵌套类来保证GetInstance方法返回的始终是同一个对象
        /// </summary>
        private class Nested
        {
            /// <summary>
            /// This static initializer runs when Nested is first touched, which happens through
            /// GetInstance, creating the single shared instance.
            /// </summary>
            internal static readonly B1ResourceManager instance = new B1ResourceManager();
        }

        #endregion
    }
}
