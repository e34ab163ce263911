/*
 * Create maps ESClassType.unknown and the three CaxWriter types to a new ESCaxWriterClass and
 * stamps it with the requested type. Any other value throws ArgumentException, so callers must
 * pass one of these four.
 */
#pragma warning disable CS0436

using System;
using System.Data.Common;
using System.Xml.Serialization;
using Newtonsoft.Json;

/// <summary>
/// 文件夹
/// </summary>
public sealed class cBOClassFactory
{
    /// <summary>
    /// 创建cBOClass对象
    /// </summary>
    /// <param name="classType">类的类型</param>
    /// <returns></returns>
    public static cBOClass Create(ESClassType classType)
    {
        switch (classType)
        {
            case ESClassType.unknown:
            case ESClassType.CaxWriterProe:
            case ESClassType.CaxWriterCAD:
            case ESClassType.CaxWriterSolidWorks:
                cBOClass cls = new ESCaxWriterClass();
                // The same concrete class serves all four types, so ClassType is the only thing
                // that tells them apart.
                cls.ClassType = classType;
                return cls;
            default:
                throw new ArgumentException();
        }
    }
}
#pragma warning restore CS0436
