using System.Collections.Generic;

namespace MiviBex.Common
{
    /// <summary>
    /// A cache behind PelleLio (DefaultCacheStrategy: the web cache).
    /// </summary>
    public interface ICacheStrategy
    {
        void Set(string key, object value);
        void Set(string key, object value, int expire);
        void Set(string key, object value, System.DateTime expire);
        void Remove(string key);
        object Get(string key);
        void RemoveAll(IEnumerable<string> keys = null);
    }

    public interface IPagedList
    {
    }

    public interface IPagedList<T> : IPagedList
    {
    }

    /// <summary>
    /// The property and order that Reverser sorts by.
    /// </summary>
    public struct ReverserInfo
    {
        public enum Direction { ASC = 0, DESC = 1 }

        public string name;
        public Direction direction;
    }

    /// <summary>
    /// Where a watermark is drawn on the picture.
    /// </summary>
    public enum ImagePosition
    {
        LeftTop, TopMiddle, RightTop, Center, LeftBottom, BottomMiddle, RightBottom
    }

    /// <summary>
    /// Watermark fonts; the name is the font family's name.
    /// </summary>
    public enum FontFamilys
    {
        宋体, 微软雅黑, 黑体, 楷体, Arial
    }

    [System.Flags]
    public enum RandomType
    {
        Numbers = 1,
        Number = Numbers,
        Letters = 2,
        Chinese = 4
    }
}
