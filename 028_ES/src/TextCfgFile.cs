/*
 * Loads a UTF-8 text file into a list of lines, lets callers read and change those lines in
 * memory, and writes them back on Save. Flat "key = value" lines are handled through the indexer.
 * Brace-nested blocks of "name value;" directives with '#' comments are handled through GetConf
 * and the two SetConf overloads. These walk a key path by finding each named block, bounded by
 * brace counting, inside the previous one, and the last key names the field. Edits that change
 * text set Chg and Save clears it, so Chg tells whether unsaved edits exist.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

public class TextCfgFile {


    /// <summary>
    /// Set to true by the indexer setter and both SetConf overloads when they change a line, and
    /// reset by Save. Loading does not set it.
    /// </summary>
    public bool Chg { get; private set; } = false;

    /// <summary>
    /// Every line of the file without its line ending; all reads and edits work on this list.
    /// </summary>
    private List<string> txts = new List<string>();
    private Dictionary<string, string> cachedCfgs = new Dictionary<string, string>();
    private string FilePath;

    public TextCfgFile(string file) {
        FilePath = file;
        init();
    }

    /// <summary>
    /// A missing file leaves the list empty, so reads return empty results and Save creates the
    /// file.
    /// </summary>
    private void init() {
        if (!File.Exists(FilePath))
            return;

        using (TextReader tr = new StreamReader(FilePath, Encoding.UTF8)) {
            string line = null;
            while ((line = tr.ReadLine()) != null) {
                txts.Add(line);
            }
            tr.Close();
        }
    }

    public string this[string key] {
        get {
            foreach (var item in txts) {
                // The key is placed into a regular expression, so a line such as "  port = 80"
                // matches "port". The lazy val group then takes the rest of the line.
                var ms = Regex.Match(item, "^(\\s)*" + key + "(\\s)*=(\\s)*(?<val>.*?)$");
                if (ms.Success)
                    return ms.Result("${val}");
            }
            return string.Empty;
        }
        set {
            for (int i = 0; i < txts.Count; i++) {
                var ms = Regex.Match(txts[i], "^(\\s)*" + key + "(\\s)*=(\\s)*(?<val>.*?)$");
                if (ms.Success) {
                    if (ms.Groups["val"].Value == value)
                        return;
                    // Keeps everything before the old value and swaps only the value, so "  port =
                    // 80" becomes "  port = 81".
                    txts[i] = txts[i].Substring(0, ms.Groups["val"].Index) + value;
                    Chg = true;
                    return;
                }
            }

            // A key not found anywhere is appended as a new "key=value" line.
            string strAdd = string.Format("{0}={1}", key, value);
            txts.Add(strAdd);
            Chg = true;
        }
    }

    private class SescPropIdx {
        public int startIdx;
        public int endIdx;
        public SescPropIdx(int start, int end) {
            startIdx = start;
            endIdx = end;
        }
    }

    /// <summary>
    /// Assumes the opening brace is on line stIdx and counts braces by line endings from the next
    /// line.
    /// </summary>
    private SescPropIdx findStructBlock(int stIdx) {
        Stack<string> bracket = new Stack<string>();
        bracket.Push("{");

        for (int i = stIdx + 1; i < txts.Count; i++) {
            var line = txts[i].Trim();
            if (line.StartsWith("#"))
                continue;
            // Strips a trailing comment so that a '{' or '}' before '#' is still seen at the line
            // end.
            if (line.IndexOf("#") > 0)
                line = line.Substring(0, line.IndexOf("#")).Trim();
            if (line.EndsWith("{"))
                bracket.Push("{");
            if (line.EndsWith("}"))
                bracket.Pop();
            // An empty stack means the matching '}' was reached, so that line ends the block.
            if (bracket.Count == 0)
                return new SescPropIdx(stIdx, i);
        }
        // If the block is never closed, it runs to the last line.
        return new SescPropIdx(stIdx, txts.Count - 1);
    }

    /// <summary>
    /// Finds the first line in [stIdx, endIdx) that starts with the name. An endIdx of -1 means the
    /// end of the file.
    /// </summary>
    private SescPropIdx findStruct(string Structname, int stIdx = 0, int endIdx = -1) {
        var reg = getRootPropRegex(Structname);

        endIdx = endIdx == -1 ? txts.Count : endIdx;
        for (int i = stIdx; i < endIdx; i++) {
            if (Regex.IsMatch(txts[i], reg)) {
                var block = findStructBlock(i);
                // A block that reaches past the allowed range is rejected rather than searched
                // further.
                if (block.endIdx > endIdx)
                    return null;
                return block;
            }
        }
        return null;
    }

    /// <summary>
    /// Walks the key path recursively. For keys ("http","server","listen") it finds "http", then
    /// "server" inside it, and returns that block.
    /// </summary>
    private SescPropIdx findStruct(SescPropIdx stIdx, params string[] subStructName) {
        List<string> structs = new List<string>(subStructName);
        // The last key is the field, not a block, so the current block is the result.
        if (structs.Count == 1)
            return stIdx;

        var name = structs[0];
        structs.RemoveAt(0);

        SescPropIdx finded = null;
        int start = stIdx.startIdx;
        // Tries each same-named block in turn, resuming after the previous one's end, until a
        // later key is found inside one.
        while ((finded = findStruct(name, start, stIdx.endIdx)) != null) {
            start = finded.endIdx;
            var innerStruct = findStruct(finded, structs.ToArray());
            if (innerStruct != null)
                return innerStruct;
        }
        return null;
    }

    /// <summary>
    /// Builds a pattern for a line starting with the key, where escaped spaces accept any run of
    /// whitespace and the key must be followed by a space, '{' or ';'.
    /// </summary>
    private string getRootPropRegex(string key) {
        var escapekey = Regex.Escape(key);
        escapekey = "^(\\s*)" + escapekey.Replace("\\ ", "(\\s+)") + "( |{|;)";
        return escapekey;
    }

    /// <summary>
    /// Scans [startIdx, endIdx), so the block's closing line is not checked, and returns the first
    /// matching index or -1.
    /// </summary>
    private int hasField(SescPropIdx st, string key) {
        var prop = getRootPropRegex(key);
        for (int i = st.startIdx; i < st.endIdx; i++) {
            if (Regex.IsMatch(txts[i], prop))
                return i;
        }
        return -1;
    }

    private string getSescConf(SescPropIdx st, string key) {
        int i = hasField(st, key);
        if (i == -1)
            return null;

        return getPropPat(txts[i], key);
    }

    /// <summary>
    /// "  listen 80; # x" with key "listen" drops "  listen ", cuts at '#', trims, and removes the
    /// ';', giving "80".
    /// </summary>
    private string getPropPat(string lineStr, string key) {
        var prop = getRootPropRegex(key);
        var propMatch = Regex.Match(lineStr, prop);
        var value = lineStr.Substring(propMatch.Length);
        if (value.IndexOf("#") > -1)
            value = value.Substring(0, value.IndexOf("#"));
        return value.Trim().TrimEnd(';').TrimEnd();
    }

    /// <summary>
    /// Returns "" when the block path is not found, but null when the block exists without the
    /// field.
    /// </summary>
    public string GetConf(params string[] keys) {
        if (keys.Length == 0)
            return "";

        SescPropIdx root = new SescPropIdx(0, txts.Count - 1);

        SescPropIdx finded = findStruct(root, keys);
        if (finded == null)
            return "";

        return getSescConf(finded, keys[keys.Length - 1]);
    }

    /// <summary>
    /// Enables or disables a directive by removing or adding a leading '#'. It returns false when
    /// the path is missing or the line already has the requested state.
    /// </summary>
    public bool SetConf(bool enable, params string[] keys) {
        if (keys.Length == 0)
            return false;

        SescPropIdx root = new SescPropIdx(0, txts.Count - 1);

        SescPropIdx finded = findStruct(root, keys);
        if (finded == null)
            return false;

        var key = keys[keys.Length - 1];
        // The field is looked up across the whole root range, first as written and then commented
        // out.
        var i = hasField(root, key);
        if (i == -1)
            i = hasField(root, "#" + key);

        if (i == -1) {
            // Copies the indentation of the second-to-last line and inserts the new directive
            // before it, adding ';' when needed.
            string prefix = txts[root.endIdx - 1].Substring(0,
                txts[root.endIdx - 1].Length - txts[root.endIdx - 1].TrimStart().Length);
            string setValue = prefix + (enable ? "" : "#") + key;
            if (!setValue.TrimEnd().EndsWith(";"))
                setValue += ";";
            txts.Insert(root.endIdx-1, setValue);
        } else {
            var setValue = txts[i];
            // A line that already starts with '#' needs no disabling, and an uncommented line
            // needs no enabling.
            if (setValue.Trim().StartsWith("#") == !enable)
                return false;

            // Enabling removes the first '#'. Disabling puts '#' before the first non-space
            // character, so "  gzip on;" becomes "  #gzip on;".
            if (enable)
                txts[i] = setValue.Substring(0, setValue.IndexOf("#")) + setValue.Substring(setValue.IndexOf("#") + 1);
            else
                txts[i] = setValue.Substring(0, setValue.IndexOf(setValue.Trim())) + "#" + setValue.Substring(setValue.IndexOf(setValue.Trim()));
        }

        Chg = true;

        return true;
    }

    /// <summary>
    /// Sets the field named by the last key inside the block found by the earlier keys. It returns
    /// false if the path is missing or the value is unchanged.
    /// </summary>
    public bool SetConf(string value, params string[] keys) {

        if (keys.Length == 0)
            return false;

        SescPropIdx root = new SescPropIdx(0, txts.Count - 1);

        SescPropIdx finded = findStruct(root, keys);
        if (finded == null)
            return false;

        var field = keys[keys.Length - 1];
        var i = hasField(finded, field);
        // A missing field is inserted before the file's last line, using the indentation of the
        // line above that.
        if (i == -1) {
            string prefix = txts[root.endIdx - 1].Substring(0,
                txts[root.endIdx - 1].Length - txts[root.endIdx - 1].TrimStart().Length);
            string setValue = prefix + field + " " + value;
            if (!setValue.TrimEnd().EndsWith(";"))
                setValue += ";";
            txts.Insert(root.endIdx, setValue);
        } else {
            // Keeps a trailing comment and the spaces before it. For "    listen 80;   # web" set
            // to "8080", the result is "    listen 8080;   # web".
            string comment = "";
            if (txts[i].IndexOf("#") != -1) {
                comment = txts[i].Substring(txts[i].IndexOf("#"));
                var s = txts[i].Substring(0, txts[i].IndexOf("#"));
                comment = s.Substring(s.TrimEnd().Length) + comment;
            }

            var existVal = getPropPat(txts[i], field);

            if (existVal == value)
                return false;
            string setValue = txts[i].Substring(0,
                txts[i].Length - txts[i].TrimStart().Length) + field + " " + value;
            if (!setValue.TrimEnd().EndsWith(";"))
                setValue += ";";
            setValue += comment;
            txts[i] = setValue;
        }
        Chg = true;

        return true;
    }

    /// <summary>
    /// The argument is a regular expression, tested against each line separately.
    /// </summary>
    public bool Contains(string regex) {
        for (int i = 0; i < txts.Count; i++) {
            if (Regex.IsMatch(txts[i], regex))
                return true;
        }
        return false;
    }

    /// <summary>
    /// Creates the parent directory if needed and rewrites the whole file as UTF-8, with a byte
    /// order mark unless bom is false.
    /// </summary>
    public void Save(bool bom = true) {
        if (!Directory.Exists(Path.GetDirectoryName(FilePath)))
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath));

        using (TextWriter tw = new StreamWriter(FilePath, false, new UTF8Encoding(bom))) {
            foreach (var str in txts) {
                tw.WriteLine(str);
            }
            tw.Close();
        }
        Chg = false;
    }
}
