/*
 * Copies an attachment from its stored path into the user's Personal folder under the file-name
 * part of FileName, overwriting any file of that name, and returns the local path.
 */
using System;
using System.IO;

namespace BoAddonBiz_FreightForwarder.UpLoad
{
    /// <summary>
    /// 附件：把业务单保存的附件文件取到本机
    /// </summary>
    internal class Common_UpLoad
    {
        /// <summary>
        /// 下载附件到本机“我的文档”，返回本机文件
        /// </summary>
        public string DownFile(string FileName, string FilePath)
        {
            string target = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Path.GetFileName(FileName));
            File.Copy(FilePath, target, true);
            return target;
        }
    }
}
