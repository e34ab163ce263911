using System;
using System.Collections.Generic;
using System.Diagnostics;

/// <summary>
/// Timing of a case operation: the first Count starts a counter and returns its id, the second
/// (with that id) stops it and traces the elapsed time with the database, user and template.
/// </summary>
public static class PerFormance
{
    private static readonly Dictionary<string, KeyValuePair<Stopwatch, int>> counters = new Dictionary<string, KeyValuePair<Stopwatch, int>>();

    public static string Count(ref CESTypeConnState st, string db, string id, int userId)
    {
        string newId = Guid.NewGuid().ToString("N");
        lock (counters)
        {
            counters[newId] = new KeyValuePair<Stopwatch, int>(Stopwatch.StartNew(), userId);
        }
        return newId;
    }

    public static void Count(ref CESTypeConnState st, string db, string id, string note, string rtId)
    {
        KeyValuePair<Stopwatch, int> c;
        lock (counters)
        {
            if (string.IsNullOrEmpty(id) || !counters.TryGetValue(id, out c)) return;
            counters.Remove(id);
        }
        Trace.WriteLine(string.Format("{0} user {1} template {2} {3}: {4} ms", db, c.Value, rtId, note, c.Key.ElapsedMilliseconds));
    }
}
