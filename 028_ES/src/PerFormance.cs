using System;
using System.Collections.Generic;
using System.Diagnostics;

/// <summary>
/// Timing of a case operation: the first Count starts a counter and returns its id, the second
/// (with that id) stops it and traces the elapsed time with the database, user and template.
/// </summary>
public static class PerFormance
{
    private static readonly Dictionary<int, KeyValuePair<Stopwatch, int>> counters = new Dictionary<int, KeyValuePair<Stopwatch, int>>();
    private static int lastId;

    public static int Count(ref CESTypeConnState st, string db, string rtId, int userId)
    {
        lock (counters)
        {
            int newId = ++lastId;
            counters[newId] = new KeyValuePair<Stopwatch, int>(Stopwatch.StartNew(), userId);
            return newId;
        }
    }

    /// <summary>Stops counter id and traces it; false when no such counter runs.</summary>
    public static bool Stop(string db, int id)
    {
        KeyValuePair<Stopwatch, int> c;
        lock (counters)
        {
            if (!counters.TryGetValue(id, out c)) return false;
            counters.Remove(id);
        }
        Trace.WriteLine(string.Format("{0} user {1}: {2} ms", db, c.Value, c.Key.ElapsedMilliseconds));
        return true;
    }

    public static void Count(ref CESTypeConnState st, string db, int id, string note, string rtId)
    {
        KeyValuePair<Stopwatch, int> c;
        lock (counters)
        {
            if (!counters.TryGetValue(id, out c)) return;
            counters.Remove(id);
        }
        Trace.WriteLine(string.Format("{0} user {1} template {2} {3}: {4} ms", db, c.Value, rtId, note, c.Key.ElapsedMilliseconds));
    }
}
