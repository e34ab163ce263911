/*
 * Converts objects to and from XML, either in files (Load, Save) or in strings (Serialize,
 * DeSerialize). The string methods reuse XmlSerializer instances cached per type, while the file
 * methods build a new serializer on each call. Both reading methods prohibit DTDs and set no XML
 * resolver, so documents with a DTD are rejected and no external resources are fetched.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace MiviBex.Common
{
    public class SerializationHelper
    {
        /// <summary>
        /// 缓存已经生成的序列化器
        /// </summary>
        private static Dictionary<int, XmlSerializer> serializer_dict = new Dictionary<int, XmlSerializer>();

        private SerializationHelper()
        { }

        /// <summary>
        /// 载入序列化器。
        /// </summary>
        /// <param name="t">对应的需要序列化的类型。</param>
        /// <returns>返回对应类型的序列化类。</returns>
        public static XmlSerializer GetSerializer(Type t)
        {
            int hashCode = t.GetHashCode();
            lock (serializer_dict)
            {
                // ContainsKey and Add run under the same lock, so two threads cannot both add the
                // same key.
                if (!serializer_dict.ContainsKey(hashCode))
                {
                    serializer_dict.Add(hashCode, new XmlSerializer(t));
                }
                return serializer_dict[hashCode];
            }
        }
        public static object Load(Type type, string filename)
        {
            FileStream fs = null;
            try
            {
                // FileShare.ReadWrite lets the file open even while another handle has it open for
                // writing.
                fs = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                XmlSerializer ser = new XmlSerializer(type);
                XmlReaderSettings settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                using (XmlReader reader = XmlReader.Create(fs, settings))
                {
                    return ser.Deserialize(reader);
                }
            }
            catch (Exception e) { throw e; }
            finally { if (fs != null) fs.Close(); }
        }

        public static bool Save(object obj, string filename)
        {
            // Any existing file is deleted first. A serialization error leaves a partly written
            // file and is rethrown, so the method either returns true or throws.
            if (File.Exists(filename))
                File.Delete(filename);
            bool flag = false;
            FileStream fs = null;
            try
            {
                fs = new FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
                XmlSerializer ser = new XmlSerializer(obj.GetType());
                ser.Serialize(fs, obj);
                flag = true;
            }
            catch (Exception e) { throw e; }
            finally { if (fs != null) fs.Close(); }
            return flag;
        }
        #region " Serialize 与 DeSerialize(类与文本相互转换) "
        public static string Serialize(object obj)
        {
            string sRslt = "";
            XmlSerializer Serializer = GetSerializer(obj.GetType());
            MemoryStream msObject = new MemoryStream();
            XmlTextWriter XmlWtrObject = null;
            StreamReader srdObject = null;
            try
            {
                XmlWtrObject = new XmlTextWriter(msObject, Encoding.UTF8);
                XmlWtrObject.Formatting = Formatting.Indented;   // 格式
                Serializer.Serialize(XmlWtrObject, obj);       // 序列化
                // The writer leaves the stream positioned at its end, so it is moved back to the
                // start before StreamReader reads the text back.
                msObject.Seek(0, SeekOrigin.Begin);              //将流定位到起始位置
                srdObject = new StreamReader(msObject);
                sRslt = srdObject.ReadToEnd();
            }
            catch (Exception exp) { throw exp; }
            finally
            {
                // Closing the writer also closes msObject; the Close calls that follow repeat it
                // without effect.
                if (XmlWtrObject != null) XmlWtrObject.Close();
                if (srdObject != null) srdObject.Close();
                msObject.Close();
            }
            return sRslt;
        }
        /// <summary>
        /// 接收要转换的类和文本结果，返回转换后的类
        /// </summary>
        /// <param name="type"></param>
        /// <param name="s"></param>
        /// <returns>转换后的类的对象：Object</returns>

        public static object DeSerialize(Type type, string s)
        {
            byte[] ByteArray = Encoding.UTF8.GetBytes(s);
            try
            {
                // Uses the cached serializer for the type, unlike Load.
                XmlSerializer Serializer = GetSerializer(type);
                XmlReaderSettings settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                using (XmlReader reader = XmlReader.Create(new MemoryStream(ByteArray), settings))
                {
                    return Serializer.Deserialize(reader);
                }
            }
            catch (Exception exp) { throw exp; }
        }
        #endregion
    }
}
