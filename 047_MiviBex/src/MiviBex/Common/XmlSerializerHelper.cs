/*
 * Extension methods that turn objects into XML text with XmlSerializer and back again. The generic
 * ToXml serializes by the static type T into a StringWriter. The non-generic overloads serialize
 * by the object's runtime type, through a stream that is written and read back with one chosen
 * encoding, UTF-8 by default. ToInstanceFromXml parses with DTDs prohibited and no external
 * resolver.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace MiviBex.Common
{
    public static class XmlSerializerHelper
    {
        public static string ToXml<T>( this T obj)
        {
            if (obj == null)
            {
                throw new NullReferenceException();
            }
            // Uses the compile-time type T, whereas the non-generic overloads below use
            // obj.GetType().
            var xs = new XmlSerializer(typeof(T));
            using (var textWrite = new StringWriter())
            {
                xs.Serialize(textWrite, obj);
                // A StringWriter reports UTF-16, so the XML declaration produced here names utf-16
                // whatever encoding the string is later saved in.
                return textWrite.ToString();
            }
        }
        /// <summary>
        /// XML字符串 转 指定类型的实例
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="xmlDocument"></param>
        /// <returns></returns>
        public static T ToInstanceFromXml<T>( this string xmlDocument)
        {
            using (StringReader reader = new StringReader(xmlDocument))
            {
                XmlSerializer xs = new XmlSerializer(typeof(T));
                // DTD content makes the reader throw instead of being expanded, and with no
                // resolver no external entities or schemas are fetched.
                var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                using (XmlReader xmlReader = XmlReader.Create(reader, settings))
                {
                    object obj = xs.Deserialize(xmlReader);
                    // If the document deserializes to null, this check fails and default(T) is
                    // returned instead of an exception.
                    if (obj is T)
                    {
                        return (T)obj;
                    }
                    return default;
                }
            }
        }
        /// <summary>
        /// 对象序列化为xml(以UTF8格式编码)
        /// </summary>
        public static string ToXml(this object obj)
        {
            return obj.ToXml(Encoding.UTF8);
        }

        /// <summary>
        /// 对象序列化为xml
        /// </summary>
        public static string ToXml(this object obj, Encoding encoding)
        {
            if (obj == null)
            {
                throw new ArgumentException("参数obj为空！");
            }
            if (encoding == null)
            {
                throw new Exception("参数encoding为空！");
            }
            using (var ms = new MemoryStream())
            {
                var serializer = new XmlSerializer(obj.GetType());
                // The bytes are written and read back with the same encoding argument; the reader
                // drops the byte order mark that the writer puts first.
                using (var writer = new StreamWriter(ms, encoding))
                {
                    serializer.Serialize(writer, obj);
                    writer.Flush();
                    ms.Position = 0;
                    return new StreamReader(ms, encoding).ReadToEnd();
                }
            }
        }
    }
}
