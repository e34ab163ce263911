/*
 * Converts objects to and from XML with XmlSerializer, either through files (Load, Save) or
 * through in-memory strings (Serialize, DeSerialize). The string methods take their serializers
 * from a cache keyed by type, which GetSerializer fills. Its lock lets concurrent callers read and
 * add entries without corrupting the dictionary. Serialize produces UTF-8 XML, and DeSerialize
 * encodes its input as UTF-8 again before parsing, so output from one can be read back by the
 * other.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.XPath;

namespace MiviBex.Common
{
    public class SerializationHelper
    {
        private static Dictionary<Type, XmlSerializer> _xmlSerializers = new Dictionary<Type, XmlSerializer>();

        private SerializationHelper()
        {
        }

        public static XmlSerializer GetSerializer(Type t)
        {
            // Serializers are cached by type and reused, because constructing an
            // XmlSerializer is costly.
            lock (_xmlSerializers)
            {
                XmlSerializer xs;
                if (!_xmlSerializers.TryGetValue(t, out xs))
                {
                    xs = new XmlSerializer(t);
                    _xmlSerializers.Add(t, xs);
                }
                return xs;
            }
        }

        /// <summary>
        ///根据指定文件名称，反序列化对象
        /// </summary>
        /// <param name="type">对象类型（类类型）</param>
        /// <param name="filename">所在文件的文件名</param>
        public static object Load(Type type, string filename)
        {
            FileStream stream = null;
            try
            {
                // FileShare.ReadWrite lets other handles keep reading or writing the file while it
                // is being deserialized.
                stream = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                XmlSerializer xs = new XmlSerializer(type);
                return xs.Deserialize(stream);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (stream != null)
                    stream.Close();
            }
        }

        /// <summary>
        /// 将对象转换为缓存到文件
        /// </summary>
        /// <param name="obj">对象</param>
        /// <param name="filename">文件名称</param>
        public static bool Save(object obj, string filename)
        {
            // The existing file is removed first, and FileMode.Create would also truncate it, so
            // the file ends up holding only the new XML.
            if (File.Exists(filename))
            {
                File.Delete(filename);
            }
            bool bResult = false;
            FileStream xFile = null;
            try
            {
                xFile = new FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
                XmlSerializer xs = new XmlSerializer(obj.GetType());
                xs.Serialize(xFile, obj);
                // Set only after Serialize completes, so a serialization error never reaches the
                // return with true.
                bResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (xFile != null)
                {
                    xFile.Close();
                }
            }
            return bResult;
        }

        public static string Serialize(object obj)
        {
            string str = "";
            XmlSerializer xs = GetSerializer(obj.GetType());

            MemoryStream ms = new MemoryStream();
            XmlTextWriter writer = null;
            StreamReader reader = null;
            try
            {
                writer = new XmlTextWriter(ms, Encoding.UTF8);
                writer.Formatting = Formatting.Indented;
                xs.Serialize(writer, obj);
                // Writing leaves the stream positioned at its end, so without rewinding, ReadToEnd
                // would return an empty string.
                ms.Seek(0, SeekOrigin.Begin);
                // StreamReader detects the UTF-8 byte order mark written by Encoding.UTF8 and
                // leaves it out of the returned text.
                reader = new StreamReader(ms);
                str = reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (writer != null)
                    writer.Close();
                if (reader != null)
                    reader.Close();

                ms.Close();
            }
            return str;
        }

        public static object DeSerialize(Type type, string s)
        {
            // The string is turned back into UTF-8 bytes, the encoding Serialize declares, so the
            // parser reads the text as it was written.
            byte[] buffer = Encoding.UTF8.GetBytes(s);
            try
            {
                XmlSerializer xs = GetSerializer(type);
                return xs.Deserialize(new MemoryStream(buffer));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
