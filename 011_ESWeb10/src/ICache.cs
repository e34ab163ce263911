using EsWeb.Models;
using EsWeb.Utility;

/// <summary>
/// Keyed cache. When minutes is omitted, Set uses 5.
/// </summary>
public interface ICache
{
    T Get<T>(string key);
    void Set(string key, object obj, double minutes = 5);
    void Remove(string key);
}
