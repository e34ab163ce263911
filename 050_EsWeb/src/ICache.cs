/// <summary>
/// String-keyed cache whose Set takes minutes, defaulting to 5.
/// </summary>
public interface ICache
{
    T Get<T>(string key);

    void Set(string key, object obj, double minutes = 5d);

    void Remove(string key);
}
