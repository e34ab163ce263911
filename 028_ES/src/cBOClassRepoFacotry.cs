/*
 * Create builds an ESCaxWriterClassRepo for unknown and the three CaxWriter class types and calls
 * Connect with the given state and two empty strings. It returns that repository. Any other type
 * leaves the switch and throws ArgumentException.
 */
#pragma warning disable CS0436

using System;
using System.Data.Common;

public sealed class cBOClassRepoFacotry
{
    /// <summary>
    /// 创建cBOClassRepo对象
    /// </summary>
    /// <param name="classType">类的类型</param>
    /// <param name="st">连接数据库服务器的类型</param>
    /// <returns>连接数据库服务器成功则返回cBOClassRepo对象，否则返回null</returns>
    public static IcBOClassRepo Create(ESClassType classType, CESTypeConnState st)
    {
        switch (classType)
        {           
            case ESClassType.CaxWriterCAD:
            case ESClassType.CaxWriterProe:
            case ESClassType.CaxWriterSolidWorks:
            case ESClassType.unknown:
                ESCaxWriterClassRepo esCaxWriterClassRepo =new ESCaxWriterClassRepo();
                esCaxWriterClassRepo.Connect(st,"","");
                 return  esCaxWriterClassRepo;
        }
        throw new ArgumentException();
    }
}
#pragma warning restore CS0436
