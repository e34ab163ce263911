/*
 * Static helper class holding file-extension lists as '|'-separated strings, with uppercase forms
 * listed explicitly in the 3D list. It also has static fields for characters, a counter, a lock
 * object and a regex.
 */
using System.Text.RegularExpressions;

/// <summary>
/// 公共函数
/// </summary>
public static class Pubfunc
{
    /// <summary>
    /// 三维设计文件扩展名
    /// </summary>
    public const string cstProFileTypeExts = ".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ";

    /// <summary>
    /// 图片文件扩展名
    /// </summary>
    private const string cstImgFileTypeExts = ".png|.jpg|.jpeg|.bmp|.gif|.tiff|.tga|.exif|.fpx|.ico";

    private static char[] _chars;
    private static long _counter;
    private static readonly object _lock;
    private static Regex _regex;
}
