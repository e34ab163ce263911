/*
 * Abstract List base adding private key-to-index and index-to-key maps; its named error codes
 * begin at ErrStart, 10100.
 */
using System.Collections.Generic;

/// <summary>
/// 业务对象列表基类
/// </summary>
public abstract class BOList<T> : List<T>
{
    private const int ErrStart = 10100;

    private Dictionary<string, int> _keyToIndex;
    private Dictionary<int, string> _indexToKey;

    private enum ErrCode : int
    {
        Undefined = -1,
        KeyExists = 10100,
        KeyDoesNotExist = 10101,
    }
}
