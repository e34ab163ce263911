/*
 * Fills OpenXml word-processing templates. The package is opened as a zip with SharpZipLib, and
 * its XML entries are parsed on demand into a cache that every method shares and that the Save
 * overloads write back. MakeDataDefine finds marker-delimited tags in body paragraphs, body-level
 * tables and three header and three footer entries, wraps each tag in an ES_ bookmark and returns
 * the field groups. SetData then writes values into those bookmarks as text or pictures, cloning
 * table rows or cells, or the whole body content in a page grid, for repeated records. Running id
 * counters keep new bookmark, relationship, media and drawing ids unique.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Text.RegularExpressions;
using System.IO;
using System.Reflection;
using ICSharpCode.SharpZipLib.Zip;
using System.Data;
using ESBasic;
using System.Drawing;
using System.Xml.XPath;

/// <summary>
/// Word 2007及以上格式的操作类
/// </summary>
public class XmlWord : IDisposable
{
    /// <summary>
    /// document.xml相对路径
    /// </summary>
    private const string DOCUMENT_PATH = "word/document.xml";

    /// <summary>
    /// header1.xml相对路径
    /// </summary>
    private const string HEADER1_PATH = "word/header1.xml";

    /// <summary>
    /// header2.xml相对路径
    /// </summary>
    private const string HEADER2_PATH = "word/header2.xml";

    /// <summary>
    /// header3.xml相对路径
    /// </summary>
    private const string HEADER3_PATH = "word/header3.xml";

    /// <summary>
    /// footer1.xml相对路径
    /// </summary>
    private const string FOOTER1_PATH = "word/footer1.xml";

    /// <summary>
    /// footer2.xml相对路径
    /// </summary>
    private const string FOOTER2_PATH = "word/footer2.xml";

    /// <summary>
    /// footer3.xml相对路径
    /// </summary>
    private const string FOOTER3_PATH = "word/footer3.xml";

    /// <summary>
    /// document.xml.rels相对路径
    /// </summary>
    private const string DOCUMENT_RELS_PATH = "word/_rels/document.xml.rels";

    /// <summary>
    /// header1.xml.rels相对路径
    /// </summary>
    private const string HEADER1_RELS_PATH = "word/_rels/header1.xml.rels";

    /// <summary>
    /// header2.xml.rels相对路径
    /// </summary>
    private const string HEADER2_RELS_PATH = "word/_rels/header2.xml.rels";

    /// <summary>
    /// header3.xml.rels相对路径
    /// </summary>
    private const string HEADER3_RELS_PATH = "word/_rels/header3.xml.rels";

    /// <summary>
    /// footer1.xml.rels相对路径
    /// </summary>
    private const string FOOTER1_RELS_PATH = "word/_rels/footer1.xml.rels";

    /// <summary>
    /// footer2.xml.rels相对路径
    /// </summary>
    private const string FOOTER2_RELS_PATH = "word/_rels/footer2.xml.rels";

    /// <summary>
    /// footer3.xml.rels相对路径
    /// </summary>
    private const string FOOTER3_RELS_PATH = "word/_rels/footer3.xml.rels";

    /// <summary>
    /// [Content_Types].xml相对路径
    /// </summary>
    private const string TYPE_PATH = "[Content_Types].xml";

    /// <summary>
    /// 标签名的前缀
    /// </summary>
    private const string NAME_PREFIX = "ES_";

    /// <summary>
    /// 行循环的标签结尾
    /// </summary>
    private const string ROWS_RNG_END = "_RNGEND";

    /// <summary>
    /// Suffix added to the name of the marker bookmark in the first row cloned from a row template.
    /// It ends with ROWS_RNG_END, so ClearTmpDetailData can select row and column markers with one
    /// suffix test and then tell them apart by this longer suffix.
    /// </summary>
    private const string ROW_RNG_END = "_R_RNGEND";

    /// <summary>
    /// Suffix added to the marker bookmark of each cell cloned from a column template.
    /// SetContinueXmlNode skips bookmarks that already end with it, so a cloned marker cell is
    /// never cloned again as a template.
    /// </summary>
    private const string COL_RNG_END = "_C_RNGEND";

    /// <summary>
    /// Key in mResMaxId for the wp:docPr id counter. GetPicIdMaxValue raises it to the highest
    /// numeric id found in the body, header and footer entries.
    /// </summary>
    private const string DOCPR_ID = "docPr";

    /// <summary>
    /// Key in mResMaxId for the pic:cNvPr id counter, seeded the same way as DOCPR_ID.
    /// </summary>
    private const string CVPR_ID = "cNvPr";

    /// <summary>
    /// Key for the relationship counter. GetResMaxId seeds it from the highest rIdN in the rels
    /// entries, and AddPictureRelsPath turns each next value into an Id of the form "rId" plus that
    /// number.
    /// </summary>
    private const string REL_ID = "RelId";

    /// <summary>
    /// Key for the number in new media/imageN targets, seeded from the highest existing
    /// media/imageN target in the rels entries.
    /// </summary>
    private const string REL_PIC_ID = "RelPicId";

    /// <summary>
    /// Key for the bookmark id counter. GetIdMaxValue() seeds it from the numeric w:id values of
    /// bookmarkStart elements in the main document.
    /// </summary>
    private const string MARK_ID = "MarkId";

    //文件路径与文档的映射表
    Dictionary<string, XmlDocument> mContentDocDic = new Dictionary<string, XmlDocument>();
    /// <summary>
    /// Caches one namespace manager per XmlDocument instance. AddXmlElement can register extra
    /// prefixes on a cached manager, and later CreateNode calls on the same document then resolve
    /// those prefixes.
    /// </summary>
    Dictionary<XmlDocument, XmlNamespaceManager> mNmDic = new Dictionary<XmlDocument, XmlNamespaceManager>();
    /// <summary>
    /// Writer(ZipFile) opens each local file named here when saving and streams it into the
    /// package, so every mapped file must still exist on disk at save time.
    /// </summary>
    Dictionary<string, string> mPicDic = new Dictionary<string, string>();//压缩包内图片路径与本地图片路径对应表
    /// <summary>
    /// GetIdMaxValue(type) pre-increments these counters and returns -1 for a key that was never
    /// seeded, so the seeding methods must run before any new id is handed out.
    /// </summary>
    Dictionary<string, int> mResMaxId = new Dictionary<string, int>();//用于全局ID唯一

    /// <summary>
    /// Stays null unless SetMergeRowCol received a positive row and column count; the page grid
    /// layout in SetData(DataTable) runs only when this is set.
    /// </summary>
    MergeRowCol mergeR;
    public void SetMergeRowCol(int row, int col)
    {
        // A zero or negative count leaves the field as it was, which is null on a fresh instance,
        // so grid layout stays off.
        if (row <= 0 || col <= 0)
        {
            return;
        }
        this.mergeR = new MergeRowCol(row, col);
    }

    /// <summary>
    /// Empty when the instance was built from a stream. Save(string) compares it with the target
    /// path to choose between updating in place and writing a copy.
    /// </summary>
    private string FilePath { get; set; }

    /// <summary>
    /// Set to null by Dispose; every method that reads package entries goes through it.
    /// </summary>
    private ZipFile ZFile { get; set; }

    /// <summary>
    /// Handed unchanged to cESM.SaveWordTmpData by SaveData2DB.
    /// </summary>
    public string RtId { get; set; }

    public CESTypeConnState st { get; set; }

    /// <summary>
    /// SaveData2DB returns at once when this is false.
    /// </summary>
    public bool SaveData { get; set; }

    /// <summary>
    /// Only opens the zip; no XML is parsed until an entry is first requested through
    /// GetXmlDoucment.
    /// </summary>
    public XmlWord(string path)
    {
        this.FilePath = path;
        this.ZFile = new ZipFile(path);
    }

    /// <summary>
    /// 主文档
    /// </summary>
    public XmlDocument MainXmlDocument
    {
        get
        {
            // Returns null when the package has no word/document.xml, and most callers dereference
            // the result directly.
            return GetXmlDoucment(DOCUMENT_PATH);
        }
    }

    #region 文档操作重写

    /// <summary>
    /// Returns the cached document for an entry path, or loads and caches it. Because each call
    /// returns the same instance, edits made through any reference accumulate in one tree.
    /// Writer(ZipFile) later re-serializes every cached document, including ones that were only
    /// read. An absent entry returns null and is not cached, so each later lookup scans the zip
    /// again.
    /// </summary>
    private XmlDocument GetXmlDoucment(string filePath)
    {
        if (mContentDocDic.ContainsKey(filePath))
        {
            return mContentDocDic[filePath];
        }
        MemoryStream ms = GetMemoryStream(filePath);
        if (ms == null)
        {
            return null;
        }
        XmlDocument doc = new XmlDocument();
        doc.Load(new StreamReader(ms, Encoding.UTF8));
        ms.Close();
        mContentDocDic.Add(filePath, doc);
        return doc;
    }

    /// <summary>
    /// Writes every cached XML document and every mapped picture into the given zip within one
    /// update batch. Each entry is replaced through Writer(zip, name, stream).
    /// </summary>
    private void Writer(ZipFile zip)
    {
        zip.BeginUpdate();
        //在流中创建XmlDocument;将XmlDocument写到ZIP中
        foreach (string path in mContentDocDic.Keys)
        {
            MemoryStream ms = new MemoryStream();
            // Each document is serialized into its own buffer and rewound, because the zip reads
            // the source streams only when CommitUpdate runs.
            mContentDocDic[path].Save(ms);
            ms.Position = 0;
            Writer(zip, path, ms);
        }
        foreach (string path in mPicDic.Keys)
        {
            // The picture file stream is handed to the zip unread; its bytes are copied during
            // CommitUpdate.
            FileStream fs = new FileStream(mPicDic[path], FileMode.Open, FileAccess.Read, FileShare.Read);
            Writer(zip, path, fs);
        }
        zip.CommitUpdate();
    }

    public void Save()
    {
        // Rewrites the changed entries inside the package this instance was opened on.
        Writer(ZFile);
    }

    /// <summary>
    /// 保存到Zip模板文件
    /// </summary>
    public void Save(Stream stream)
    {
        // Runs two batches. The first copies every entry of the open package into the new zip. The
        // second (Writer) deletes and re-adds each cached document and picture, so the edited
        // versions replace the copied ones.
        ZipFile tempZipFile = ZipFile.Create(stream);
        tempZipFile.BeginUpdate();
        foreach (ZipEntry ze in ZFile)
        {
            if (ze.IsDirectory) tempZipFile.Add(ze);
            // The entry is read from ZFile, the source package, not from the zip being built.
            if (ze.IsFile) Writer(tempZipFile, ze.Name, GetMemoryStream(ze));
        }
        tempZipFile.CommitUpdate();
        Writer(tempZipFile);
        tempZipFile.Close();
    }

    public void Save(string path)
    {
        // Plain string equality decides this, so another spelling of the same file goes through
        // the copy branch.
        if (FilePath == path)
        {
            Save();
            return;
        }
        ZipFile tempZipFile = ZipFile.Create(path);
        tempZipFile.BeginUpdate();
        foreach (ZipEntry ze in ZFile)
        {
            if (ze.IsDirectory) tempZipFile.Add(ze);
            if (ze.IsFile) Writer(tempZipFile, ze.Name, GetMemoryStream(ze));
        }
        tempZipFile.CommitUpdate();
        Writer(tempZipFile);
        tempZipFile.Close();
    }

    public void Close()
    {
        // Same as Dispose.
        this.Dispose();
    }

    public void Dispose()
    {
        // Only the zip is closed; the cached documents stay in memory, but Save() needs ZFile to
        // write them out again.
        if (ZFile != null)
        {
            ZFile.Close();
        }
        ZFile = null;
    }

    /// <summary>
    /// 写入到ZipFile对象中
    /// </summary>
    /// <param name="zip">压缩文件对象</param>
    /// <param name="name">压缩文件名</param>
    /// <param name="m">压缩文件流</param>
    private void Writer(ZipFile zip, string name, Stream m)
    {
        // Replaces a single entry: any entry with the same name is deleted, then the stream is
        // added under that name. The caller must hold an open BeginUpdate/CommitUpdate batch, and
        // the stream must stay readable until the commit.
        foreach (ZipEntry ze in zip)
        {
            if (ze.Name == name)
            {
                zip.Delete(ze);
            }
        }
        zip.Add(new NewMethod(m), name);
    }

    /// <summary>
    /// 从zip定位文件到流中
    /// </summary>
    /// <param name="ze">压缩文件项</param>
    /// <returns></returns>
    private MemoryStream GetMemoryStream(ZipEntry ze)
    {
        // Copies the decompressed entry into memory through a fixed-size buffer and rewinds it, so
        // callers can read it after the entry stream has been closed.
        MemoryStream m = new MemoryStream();
        byte[] b = new byte[12040];
        Stream s = ZFile.GetInputStream(ze);
        int size = 0;
        while ((size = s.Read(b, 0, b.Length)) > 0)
        {
            m.Write(b, 0, size);
        }
        s.Close();
        m.Position = 0;
        return m;
    }

    private MemoryStream GetMemoryStream(string name)
    {
        // Linear scan for an exact entry name. The null result for an absent name is how
        // GetXmlDoucment notices, for example, that a header entry does not exist.
        foreach (ZipEntry ze in ZFile)
        {
            if (ze.Name == name)
            {
                return GetMemoryStream(ze);
            }
        }
        return null;
    }

    /// <summary>
    /// 根据匹配的起止索引定位标签所在的起止节点
    /// </summary>
    /// <param name="positionDictionary">元素节点相对当前段落初始位置索引</param>
    /// <param name="key1">匹配起始索引</param>
    /// <param name="key2">匹配截止索引</param>
    /// <returns></returns>
    private WordNLocation GetLocation(Dictionary<XmlNode, KeyValuePair<int, int>> positionDictionary, int key1, int key2)
    {
        // Each node's pair holds the start offset and the exclusive end offset of its text in the
        // joined paragraph text. The start node is the first whose range contains key1 (Key <=
        // key1 < Value). The end node is the first whose range satisfies Key < key2 <= Value. For
        // the texts "ab", "{x}", "c", the ranges are [0,2), [2,5), [5,6). A match at index 2 with
        // length 3 gives the second node for both ends, with StartIndex 0 and EndIndex 3. Empty
        // nodes match neither test.
        WordNLocation wnl = new WordNLocation();
        foreach (XmlNode node in positionDictionary.Keys)
        {
            if (wnl.StartNode == null)
            {
                if (key1 >= positionDictionary[node].Key)
                {
                    if (key1 < positionDictionary[node].Value)
                    {
                        wnl.StartIndex = key1 - positionDictionary[node].Key;
                        wnl.StartNode = node;
                    }
                }
            }
            if (wnl.EndNode == null)
            {
                if (key2 > positionDictionary[node].Key)
                {
                    if (key2 <= positionDictionary[node].Value)
                    {
                        wnl.EndIndex = key2 - positionDictionary[node].Key;
                        wnl.EndNode = node;
                        // The start test runs before the end test in the same pass, so one node
                        // can be both; once the end is found the search stops.
                        break;
                    }
                }
            }
        }
        return wnl;
    }

    /// <summary>
    /// Joins the texts of the given w:t nodes, so a tag split across several runs is still found.
    /// Both markers are escaped, so their characters match literally. The lazy name group stops at
    /// the first end marker, so two adjacent tags yield two names. A name needs at least one
    /// character and cannot contain a newline.
    /// </summary>
    private List<WordNLocation> GetWordNlocationList(XmlNodeList nodes, string startTag, string endTag)
    {
        List<WordNLocation> wordNLocationList = new List<WordNLocation>();
        StringBuilder sb = new StringBuilder();
        Dictionary<XmlNode, KeyValuePair<int, int>> positionDictionary = new Dictionary<XmlNode, KeyValuePair<int, int>>();
        foreach (XmlNode node in nodes)
        {
            // The pair stores where this node's text begins and ends within the joined string;
            // GetLocation relies on that layout.
            positionDictionary.Add(node, new KeyValuePair<int, int>(sb.Length, sb.Length + node.InnerText.Length));
            sb.Append(node.InnerText);
        }
        foreach (Match m in Regex.Matches(sb.ToString(), Regex.Escape(startTag) + "(?<name>.+?)" + Regex.Escape(endTag)))
        {
            WordNLocation location = GetLocation(positionDictionary, m.Index, m.Index + m.Length);
            location.Name = m.Result("${name}");
            wordNLocationList.Add(location);
        }
        return wordNLocationList;
    }

    /// <summary>
    /// Registers every xmlns: prefix declared on the root element, plus the root's namespace under
    /// the empty prefix. A prefix declared only on inner elements is unknown here, so XPath queries
    /// that use it work only after AddXmlElement registers it.
    /// </summary>
    private XmlNamespaceManager GetNamespaceManager(XmlDocument doc)
    {
        if (mNmDic.ContainsKey(doc))
        {
            return mNmDic[doc];
        }
        XmlNamespaceManager nm = new XmlNamespaceManager(doc.NameTable);
        foreach (XmlAttribute attr in doc.DocumentElement.Attributes)
        {
            if (attr.Name.StartsWith("xmlns:"))
            {
                nm.AddNamespace(attr.Name.Substring("xmlns:".Length), attr.Value);
            }
        }
        if (!String.IsNullOrEmpty(doc.DocumentElement.NamespaceURI))
        {
            nm.AddNamespace("", doc.DocumentElement.NamespaceURI);
        }
        mNmDic.Add(doc, nm);
        return nm;
    }

    private int GetRows(XmlNode node, XmlNamespaceManager nm)
    {
        // Returns the node's index among the direct w:tr children of its enclosing table, or -1.
        // The caller passes a w:tr that lies inside a w:tbl.
        XmlNodeList rows = GetTrNode(node, "w:tbl").SelectNodes("./w:tr", nm);
        for (int i = 0; i < rows.Count; i++)
        {
            if (node == rows[i]) { return i; }
        }
        return -1;
    }
    private int GetCols(XmlNode node, XmlNamespaceManager nm)
    {
        // Same lookup for a w:tc among the cells of its enclosing row.
        XmlNodeList cols = GetTrNode(node, "w:tr").SelectNodes("./w:tc", nm);
        for (int i = 0; i < cols.Count; i++)
        {
            if (node == cols[i]) { return i; }
        }
        return -1;
    }
    #endregion

    /// <summary>
    /// 解析模版中的标签并生成数据定义
    /// </summary>
    /// <param name="startTag">标签起始标记</param>
    /// <param name="endTag">标签结束标记</param>
    /// <param name="startwith_m_">表格中的标签是否全部作为简单标签</param>
    /// <param name="repeat">重复出现的标签名</param>
    /// <returns>转化后的数据集</returns>
    public ESDBTablesWord MakeDataDefine(string startTag, string endTag, bool startwith_m_, ref string repeat)
    {
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        // Holds each distinct tag name in scan order; a second sighting anywhere goes into
        // repeatList instead.
        List<string> tagNameList = new List<string>();

        List<string> repeatList = new List<string>();
        List<WordNLocation> wordNLocationList = new List<WordNLocation>();
        Dictionary<string, List<WordNLocation>> wordNLocationDic = new Dictionary<string, List<WordNLocation>>();

        List<string> simpleList = new List<string>();
        // Selects only paragraphs that are direct children of w:body; table cells are scanned in
        // the next loop.
        foreach (XmlNode node in doc.SelectNodes("//w:body/w:p", nm))
        {
            var tmps = GetWordNlocationList(node.SelectNodes("./w:r/w:t", nm), startTag, endTag);

            if (tmps.Count != 0)
            {
                foreach (WordNLocation wnl in tmps)
                {
                    simpleList.Add(wnl.Name);
                    if (!tagNameList.Contains(wnl.Name))
                    {
                        tagNameList.Add(wnl.Name);
                    }
                    else
                    {
                        repeatList.Add(wnl.Name);
                    }
                }
                // Locations in one paragraph are stored last first. SetContinueXmlNode then splits
                // runs from the end of the paragraph backward, so splitting a later tag leaves the
                // node and offsets of an earlier tag in the same w:t unchanged.
                tmps.Reverse();
                wordNLocationList.AddRange(tmps);
            }
        }

        //先确定分组
        Dictionary<string, List<string>> xxx = new Dictionary<string, List<string>>();
        int n = 1;
        foreach (XmlNode node in doc.SelectNodes("//w:body/w:tbl", nm))
        {
            //type为byCol或者byRow，同一表格中方向或位置不一致的标签被剔除
            CESEnum_TabStyle type = CESEnum_TabStyle.simple;
            // The row index (byRow) or column index (byCol) of the first directional tag; every
            // later directional tag in this table must share it.
            int pos = 0;

            // Only cell paragraphs directly under this table's rows; paragraphs of nested tables
            // do not match this path.
            foreach (XmlNode trNode in node.SelectNodes("./w:tr/w:tc/w:p", nm))
            {
                var tmps = GetWordNlocationList(trNode.SelectNodes("./w:r/w:t", nm), startTag, endTag);
                if (tmps.Count != 0)
                {
                    //先检查列数、行数的内容有无错误
                    for (int i = tmps.Count - 1; i >= 0; i--)
                    {
                        var item = tmps[i].Name;
                        if (item.StartsWith("c_"))
                        {
                            if (type == CESEnum_TabStyle.simple)
                            {
                                type = CESEnum_TabStyle.byCol;
                                pos = GetCols(GetTrNode(trNode, "w:tc"), nm);
                            }
                            if (type == CESEnum_TabStyle.byRow) { tmps.RemoveAt(i); }
                            if (type == CESEnum_TabStyle.byCol && pos != GetCols(GetTrNode(trNode, "w:tc"), nm)) { tmps.RemoveAt(i); }
                        }
                        if (!item.StartsWith("c_") && !item.StartsWith("m_"))
                        {
                            if (type == CESEnum_TabStyle.simple)
                            {
                                type = CESEnum_TabStyle.byRow;
                                pos = GetRows(GetTrNode(trNode, "w:tr"), nm);
                            }
                            if (type == CESEnum_TabStyle.byCol) { tmps.RemoveAt(i); }
                            if (type == CESEnum_TabStyle.byRow && pos != GetRows(GetTrNode(trNode, "w:tr"), nm)) { tmps.RemoveAt(i); }
                        }
                    }
                    // The surviving tags join the table's group and take part in the duplicate
                    // check like body tags.
                    foreach (var item in tmps)
                    {
                        var tableName = "T" + n;
                        if (!xxx.ContainsKey(tableName))
                        {
                            xxx.Add(tableName, new List<string>());
                        }
                        xxx[tableName].Add(item.Name);
                        if (!tagNameList.Contains(item.Name))
                        {
                            tagNameList.Add(item.Name);
                        }
                        else
                        {
                            repeatList.Add(item.Name);
                        }
                    }
                    tmps.Reverse();
                    wordNLocationList.AddRange(tmps);
                }
            }
            n++;
        }
        // Maps each header or footer entry path to the tag names found in it; all of them later
        // join the "simple" group.
        Dictionary<string, List<string>> xxx2 = new Dictionary<string, List<string>>();
        // Only these six fixed entry names are scanned; headers or footers stored under other
        // names are not.
        string[] headerFooterPaths = new string[] { HEADER1_PATH, HEADER2_PATH, HEADER3_PATH, FOOTER1_PATH, FOOTER2_PATH, FOOTER3_PATH };
        foreach (var hfp in headerFooterPaths)
        {
            XmlDocument hf = GetXmlDoucment(hfp);
            if (hf != null)
            {
                var hdnm = GetNamespaceManager(hf);
                foreach (XmlNode node in hf.SelectNodes("//w:p", nm))
                {
                    var tmps = GetWordNlocationList(node.SelectNodes("./w:r/w:t", nm), startTag, endTag);
                    if (tmps.Count != 0)
                    {
                        // Header and footer locations are kept per entry because each entry is its
                        // own XmlDocument and needs its own bookmark pass.
                        if (!wordNLocationDic.ContainsKey(hfp))
                        {
                            wordNLocationDic.Add(hfp, new List<WordNLocation>());
                        }
                        foreach (var item in tmps)
                        {
                            if (!xxx2.ContainsKey(hfp))
                            {
                                xxx2.Add(hfp, new List<string>());
                            }
                            xxx2[hfp].Add(item.Name);
                            if (!tagNameList.Contains(item.Name))
                            {
                                tagNameList.Add(item.Name);
                            }
                            else
                            {
                                repeatList.Add(item.Name);
                            }
                        }
                        tmps.Reverse();
                        wordNLocationDic[hfp].AddRange(tmps);
                    }
                }
            }
        }
        // One list item per extra sighting: a name that appears three times produces "A,A".
        repeat = String.Join(",", repeatList.ToArray());

        ESDBTablesWord retTables = new ESDBTablesWord();

        Dictionary<string, List<string>> group = new Dictionary<string, List<string>>();
        //有重复标签则返回
        if (repeatList.Count > 0)
        {
            // No bookmark has been written at this point, so a duplicate leaves the document
            // exactly as it was loaded.
            return retTables;
        }
        group.Add("simple", new List<string>());
        if (simpleList.Count > 0 || xxx2.Count > 0)
        {
            group["simple"].AddRange(simpleList);
            foreach (var item in xxx2.Keys)
            {
                group["simple"].AddRange(xxx2[item]);
            }
        }
        int rowNum = 0;
        int colNum = 0;
        // In each table group, "m_" names go to "simple", as does every name when startwith_m_ is
        // true; the rest form one repeat group. Any "c_" name, even one moved to simple, makes the
        // group a column group. For example, m_Title, c_Qty and c_Price give simple += m_Title and
        // C1 = [c_Qty, c_Price]. If nothing remains in val, the table adds no group.
        foreach (string key in xxx.Keys)
        {
            //确定行列的走向
            List<string> val = new List<string>();
            string type = "R";
            foreach (var item in xxx[key])
            {
                if (item.StartsWith("m_") || startwith_m_) { group["simple"].Add(item); }
                else { val.Add(item); }
                if (item.StartsWith("c_")) { type = "C"; }
            }
            if (type == "C" && val.Count > 0)
            {
                // Column and row groups are numbered separately, so the first column table is C1
                // even when R1 already exists.
                colNum++;
                group.Add(type + colNum, val);
            }
            if (type == "R" && val.Count > 0)
            {
                rowNum++;
                group.Add(type + rowNum, val);
            }
        }
        if (group["simple"].Count == 0)
        {
            group.Remove("simple");
        }

        //设置书签
        RemoveBookmarks();
        GetIdMaxValue();
        SetContinueXmlNode(doc, wordNLocationList, nm);
        foreach (var item in wordNLocationDic.Keys)
        {
            XmlDocument tmp = GetXmlDoucment(item);
            // Header and footer bookmarks are inserted with each entry's own document and
            // namespace manager.
            SetContinueXmlNode(tmp, wordNLocationDic[item], GetNamespaceManager(tmp));
        }
        //生成ESDBTablesWord
        foreach (var item in group.Keys)
        {
            // Each group becomes one table named after the group key, with one field named after
            // each tag.
            ESDBTableWord dt = new ESDBTableWord();
            dt.Name = item;
            foreach (var element in group[item])
            {
                ESDBFieldsWord dfs = dt.Fields;
                ESDBFieldWord df = new ESDBFieldWord();
                df.Name = element;
                dfs.Add(df);
            }
            retTables.Add(dt);
        }
        return retTables;
    }

    private XmlNode SearcheRangeBookMarkStart(XmlDocument doc, XmlNode node, XmlNamespaceManager nm, string markName)
    {
        // Handles one paragraph. It finds the named bookmarkStart and its bookmarkEnd by w:id,
        // resets the first run after the start to a single preserved space, and deletes the other
        // siblings before the end mark while keeping bookmark marks. It returns that run, which
        // the fill methods then write into. It returns null when the paragraph has no such
        // bookmark.
        XmlNode startNode = node.SelectSingleNode("./w:bookmarkStart[@w:name='" + markName + "']", nm);
        if (startNode == null)
        {
            return null;
        }
        XmlNode endNode = node.SelectSingleNode("./w:bookmarkEnd[@w:id='" + startNode.Attributes["w:id"].Value + "']", nm);
        XmlNode wNode = startNode.NextSibling;
        // A w:r must follow the start mark in the same paragraph; the walk has no other stop.
        while (wNode.Name != "w:r") { wNode = wNode.NextSibling; }
        // A run that held a picture is turned back into a text run so the text path below can use
        // it.
        if (wNode.LastChild.Name == "w:drawing")
        {
            wNode.RemoveChild(wNode.LastChild);
            AddXmlElement(wNode, "w:t", null, null);
        }
        // xml:space="preserve" keeps the single space from being treated as ignorable whitespace.
        wNode.SelectSingleNode("./w:t", nm).InnerText = " ";
        ((XmlElement)wNode.SelectSingleNode("./w:t", nm)).SetAttribute("xml:space", "preserve");


        //移除书签范围内其余的节点
        startNode = wNode.NextSibling;
        // Each pass moves ahead one sibling and then removes the sibling just passed, so the node
        // being removed is never the loop's current node. The end mark itself is never removed. If
        // no matching end mark follows in this paragraph, the loop stops only when it runs out of
        // siblings.
        while (startNode != endNode)
        {
            startNode = startNode.NextSibling;
            if (startNode == null) { break; }
            if (startNode.PreviousSibling.Name != "w:bookmarkStart" && startNode.PreviousSibling.Name != "w:bookmarkEnd")
            {
                startNode.PreviousSibling.ParentNode.RemoveChild(startNode.PreviousSibling);
            }
        }
        return wNode;
    }

    private XmlNode SearcheRangeBookMarkStart(string markName)
    {
        // Searches body paragraphs first, then the cell paragraphs of body-level tables, then
        // headers and footers, and returns the first hit. Finding a bookmark also clears its
        // content as a side effect.
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        XmlNode retNode = null;
        foreach (XmlNode node in doc.SelectNodes("//w:body/w:p", nm))
        {
            retNode = SearcheRangeBookMarkStart(doc, node, nm, markName);
            if (retNode != null)
            {
                return retNode;
            }
        }

        //检索表格
        foreach (XmlNode node in doc.SelectNodes("//w:body/w:tbl", nm))
        {
            foreach (XmlNode trNode in node.SelectNodes("./w:tr/w:tc/w:p", nm))
            {
                retNode = SearcheRangeBookMarkStart(doc, trNode, nm, markName);
                if (retNode != null)
                {
                    return retNode;
                }
            }
        }
        string[] headerFooterPaths = new string[] { HEADER1_PATH, HEADER2_PATH, HEADER3_PATH, FOOTER1_PATH, FOOTER2_PATH, FOOTER3_PATH };
        foreach (var hfp in headerFooterPaths)
        {
            XmlDocument hf = GetXmlDoucment(hfp);
            if (hf != null)
            {
                var hdnm = GetNamespaceManager(hf);
                foreach (XmlNode node in hf.SelectNodes("//w:p", nm))
                {
                    retNode = SearcheRangeBookMarkStart(hf, node, hdnm, markName);
                    if (retNode != null)
                    {
                        // Records which header or footer rels entry belongs to this bookmark, so
                        // AddPictureRelsPath adds a picture relationship next to the entry that
                        // holds it. The first recorded path is kept.
                        if (!mRelsPathDic.ContainsKey(markName))
                        {
                            mRelsPathDic.Add(markName, GetRelsPath(hfp));
                        }
                        return retNode;
                    }
                }
            }
        }
        return retNode;
    }

    /// <summary>
    /// Filled only by the lookup above and read only by AddPictureRelsPath for header and footer
    /// pictures.
    /// </summary>
    private Dictionary<string, string> mRelsPathDic = new Dictionary<string, string>();
    string GetRelsPath(string wordPath)
    {
        // Maps the six header and footer entry paths to their rels paths; any other path gives "".
        switch (wordPath)
        {
            case HEADER1_PATH:
                {
                    return HEADER1_RELS_PATH;
                }
            case HEADER2_PATH:
                {
                    return HEADER2_RELS_PATH;
                }
            case HEADER3_PATH:
                {
                    return HEADER3_RELS_PATH;
                }
            case FOOTER1_PATH:
                {
                    return FOOTER1_RELS_PATH;
                }
            case FOOTER2_PATH:
                {
                    return FOOTER2_RELS_PATH;
                }
            case FOOTER3_PATH:
                {
                    return FOOTER3_RELS_PATH;
                }
        }
        return "";
    }

    /// <summary>
    /// 获得节点所在的指定名称的上级节点
    /// </summary>
    /// <param name="node"></param>
    /// <param name="walkFlag">上级节点名称</param>
    /// <returns></returns>
    private XmlNode GetTrNode(XmlNode node, string walkFlag)
    {
        // Climbs until the parent has the qualified name walkFlag and returns that parent, so the
        // node itself is never returned. For a w:t in a run, paragraph, cell and row, walkFlag
        // "w:tr" returns the row. With no such ancestor, the walk reaches a null parent and
        // throws.
        while (node.ParentNode.Name != walkFlag)
        {
            node = node.ParentNode;
        }
        return node.ParentNode;
    }

    /// <summary>
    /// 将给定的字典对应段落设置成循环段落
    /// </summary>
    /// <param name="dir">需要设置的XmlNode集合</param>
    /// <param name="typeStyle">遍历方向</param>
    /// <param name="isRoot">是否是第一次编辑</param>
    private void SetContinueXmlNode(Dictionary<string, XmlNode> dir, CESEnum_TabStyle typeStyle, bool isRoot)
    {
        // Runs once for each record after the first. It clones the row or cell that still holds
        // the previous record's values and inserts the clone before it. The template keeps its
        // place and is refilled, so records end up in data order with the last one in the
        // template. On the first call (isRoot), one bookmark per clone is kept and renamed with a
        // marker suffix for ClearTmpDetailData; the other ES_ bookmarks in clones are removed.
        bool isrootApply = true;
        //目前的循环模版仅仅支持行循环和列循环
        if (typeStyle == CESEnum_TabStyle.byRow)
        {
            bool isEmptyRow = true;
            // Only the first key is examined: when the row after its template row is an empty
            // w:tr, each new copy consumes that blank row instead of making the table longer.
            foreach (string item in dir.Keys)
            {
                XmlNode node = GetTrNode(dir[item], "w:tr");
                if (node.NextSibling == null || node.NextSibling.Name != "w:tr" || !String.IsNullOrEmpty(node.NextSibling.InnerText))
                {
                    break;
                }
                else
                {
                    isEmptyRow = false;
                    break;
                }
            }

            // Only the row of the first key is cloned, because every branch ends in break; all row
            // tags of a group are expected in that one row.
            foreach (string item in dir.Keys)
            {
                XmlNode node = GetTrNode(dir[item], "w:tr");
                XmlNamespaceManager nm = GetNamespaceManager(node.OwnerDocument);
                XmlNode cloneNode = node.Clone();
                foreach (XmlNode item1 in cloneNode.SelectNodes("./w:tc/w:p", nm))
                {
                    XmlNode startMark = item1.SelectSingleNode("./w:bookmarkStart[starts-with(@w:name,'" + NAME_PREFIX + "')]", nm);
                    if (startMark != null)
                    {
                        XmlNode endMark = item1.SelectSingleNode("./w:bookmarkEnd[@w:id='" + startMark.Attributes["w:id"].Value + "']", nm);
                        // isrootApply lets only the first ES_ bookmark in the first clone become
                        // the row marker, with a fresh id on both marks.
                        if (isRoot && isrootApply != false)
                        {
                            int n = GetIdMaxValue(MARK_ID);
                            startMark.Attributes["w:name"].Value = startMark.Attributes["w:name"].Value + ROW_RNG_END;
                            startMark.Attributes["w:id"].Value = n.ToString();
                            endMark.Attributes["w:id"].Value = n.ToString();
                            isrootApply = false;
                        }
                        else
                        {
                            startMark.ParentNode.RemoveChild(startMark);
                            if (endMark != null)
                            {
                                endMark.ParentNode.RemoveChild(endMark);
                            }
                        }
                    }
                }
                node.ParentNode.InsertBefore(cloneNode, node);
                // Dropping w:val from vMerge restart in the template row makes it continue the
                // vertical merge begun in the clone above instead of starting a new one.
                foreach (XmlNode t in node.SelectNodes("./w:tc/w:tcPr/w:vMerge[@w:val='restart']", nm))
                {
                    t.Attributes.Remove(t.Attributes["w:val"]);
                }
                if (isEmptyRow)
                {
                    break;
                }
                else
                {
                    // Removes the blank row that now follows the template.
                    node.ParentNode.RemoveChild(node.NextSibling);
                    break;
                }
            }
        }
        else if (typeStyle == CESEnum_TabStyle.byCol)
        {
            // Any key whose cell is followed by an empty w:tc makes each new copy consume that
            // blank cell.
            bool isEmptyColumn = true;
            foreach (string item in dir.Keys)
            {
                XmlNode node = GetTrNode(dir[item], "w:tc");
                if (node.NextSibling != null && node.NextSibling.Name == "w:tc" && String.IsNullOrEmpty(node.NextSibling.InnerText))
                {
                    isEmptyColumn = false;
                }
            }
            XmlNode tblNode = null;
            foreach (string item in dir.Keys)
            {
                tblNode = GetTrNode(dir[item], "w:tbl");
                break;
            }
            XmlNamespaceManager nm = GetNamespaceManager(tblNode.OwnerDocument);
            // Every ES_c_ cell of the table is cloned, across all rows, so the column grows as a
            // whole; marker cells from earlier calls are skipped.
            foreach (XmlNode item in tblNode.SelectNodes("./w:tr/w:tc/w:p/w:bookmarkStart[starts-with(@w:name,'" + NAME_PREFIX + "c_')]", nm))
            {
                if (item.Attributes["w:name"].Value.EndsWith(COL_RNG_END))
                {
                    continue;
                }
                XmlNode node = GetTrNode(item, "w:tc");
                // Reset for each cell, so on the first call every cloned cell keeps one bookmark
                // renamed with COL_RNG_END.
                isrootApply = true;
                XmlNode cloneNode = node.Clone();
                foreach (XmlNode item1 in cloneNode.SelectNodes("./w:p", nm))
                {
                    XmlNode startMark = item1.SelectSingleNode("./w:bookmarkStart", nm);
                    if (startMark != null)
                    {
                        XmlNode endMark = item1.SelectSingleNode("./w:bookmarkEnd[@w:id='" + startMark.Attributes["w:id"].Value + "']", nm);
                        if (isRoot && isrootApply != false)
                        {
                            int n = GetIdMaxValue(MARK_ID);
                            startMark.Attributes["w:name"].Value = startMark.Attributes["w:name"].Value + COL_RNG_END;
                            startMark.Attributes["w:id"].Value = n.ToString();
                            endMark.Attributes["w:id"].Value = n.ToString();
                            isrootApply = false;
                        }
                        else
                        {
                            startMark.ParentNode.RemoveChild(startMark);
                            if (endMark != null)
                            {
                                endMark.ParentNode.RemoveChild(endMark);
                            }
                        }
                    }
                }
                node.ParentNode.InsertBefore(cloneNode, node);
                if (!isEmptyColumn)
                {
                    node.ParentNode.RemoveChild(node.NextSibling);
                }
            }
        }
    }

    /// <summary>
    /// 将节点复制一份插入到这些节点之前
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="nodes"></param>
    private void SetContinueRowXmlNode(XmlDocument doc, XmlNodeList nodes)
    {
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        XmlNode parentNode = doc.SelectSingleNode("//w:body", nm);
        // Clones of the body nodes captured at the first record, except the section properties, go
        // in front of the first of them. The previous record's content therefore stays above, and
        // the nodes still holding the bookmark runs stay last to be refilled.
        XmlNode refNode = nodes[0];
        foreach (XmlNode xn in nodes)
        {
            if (xn.Name == "w:sectPr")
            {
                continue;
            }
            parentNode.InsertBefore(xn.Clone(), refNode);
        }
    }

    /// <summary>
    /// 将nodes作为新的一页加入pageNodes
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="nodes"></param>
    /// <param name="pageNodes"></param>
    private void SetContinuePageNode(XmlDocument doc, XmlNodeList nodes, List<XmlNodeList> pageNodes)
    {
        // Adds one page of body content as the child list of a detached tmpRoot element. On the
        // first call the nodes themselves are moved out of the body, so page 0 holds the live
        // nodes that the bookmark runs belong to. Later calls clone them, so each later page
        // copies the previous record's values, and page 0 ends with the last record.
        if (pageNodes == null)
        {
            pageNodes = new List<XmlNodeList>();
        }
        bool isClone = false;
        if (pageNodes.Count >= 1)
        {
            isClone = true;
        }
        XmlElement tmpElement = doc.CreateElement("tmpRoot");
        foreach (XmlNode xn in nodes)
        {
            if (xn.Name == "w:sectPr")
            {
                continue;
            }
            if (isClone)
            {
                tmpElement.AppendChild(xn.Clone());
            }
            else
            {
                tmpElement.AppendChild(xn);
            }

        }
        pageNodes.Add(tmpElement.ChildNodes);

    }


    /// <summary>
    /// 自动形成页数
    /// 针对主文档
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="count">行数</param>
    /// <param name="row">每页行数</param>
    /// <param name="col">每页列数</param>
    private void SetContinueXmlDocNode(XmlDocument doc, int count, int row, int col)
    {
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        XmlNode parentNode = doc.SelectSingleNode("//w:body", nm);
        // The body is emptied completely, including its w:sectPr, which SetData appends again
        // afterwards. pages is the ceiling of count / (row * col): 10 records at 2 × 3 give (10 +
        // 5) / 6 = 2 pages.
        parentNode.RemoveAll();
        int cp = row * col;
        int pages = (count + cp - 1) / cp;
        for (int i = 0; i < pages; i++)
        {
            XmlNode table = CreateTableXmlNode(doc, row, col);
            parentNode.AppendChild(table);
            // Page breaks go between grid tables only, not after the last.
            if (i != pages - 1)
            {
                SetBreakPageNode(doc);
            }
        }
    }

    /// <summary>
    /// 插入换页符
    /// </summary>
    /// <param name="doc"></param>
    private void SetBreakPageNode(XmlDocument doc)
    {
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        XmlNode parentNode = doc.SelectSingleNode("//w:body", nm);
        // Two paragraphs are appended at the end of the body; only the second carries the run with
        // the page-type w:br.
        XmlNode table = AddXmlElement(parentNode, "w:p", null, new Dictionary<string, string>() { { "w:rsidR", "00623DFE" }, { "w:rsidRDefault", "00623DFE" } });
        table = AddXmlElement(parentNode, "w:p", null, new Dictionary<string, string>() { { "w:rsidR", "00623DFE" }, { "w:rsidRDefault", "00623DFE" } });
        XmlNode w = AddXmlElement(table, "w:r", null, null);
        AddXmlElement(w, "w:br", null, new Dictionary<string, string>() { { "w:type", "page" } });
    }

    /// <summary>
    /// 创建一个按行列方式的表格
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="row1">行数</param>
    /// <param name="col1">列数</param>
    /// <returns></returns>
    private XmlNode CreateTableXmlNode(XmlDocument doc, int row1, int col1)
    {
        // Builds a borderless row1 × col1 table with auto widths. The attribute main="1", written
        // without a namespace, lets SetContinueColRowXmlnode select only these grid tables. Each
        // cell gets an empty paragraph.
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        XmlNode tbl = CreateNode(doc, nm, "w:tbl");
        AddXmlAttribute(tbl, nm, new Dictionary<string, string>() { { "main", "1" } });
        XmlNode tblPr = AddXmlElement(tbl, "w:tblPr", null, null);
        AddXmlElement(tblPr, "w:tblStyle", null, new Dictionary<string, string>() { { "w:val", "a7" } });
        AddXmlElement(tblPr, "w:tblW", null, new Dictionary<string, string>() { { "w:w", "0" }, { "w:type", "auto" } });
        XmlNode tblBorders = AddXmlElement(tblPr, "w:tblBorders", null, null);
        AddXmlElement(tblBorders, "w:top", null, new Dictionary<string, string>() { { "w:val", "none" }, { "w:sz", "0" }, { "w:space", "0" }, { "w:color", "auto" } });
        AddXmlElement(tblBorders, "w:left", null, new Dictionary<string, string>() { { "w:val", "none" }, { "w:sz", "0" }, { "w:space", "0" }, { "w:color", "auto" } });
        AddXmlElement(tblBorders, "w:bottom", null, new Dictionary<string, string>() { { "w:val", "none" }, { "w:sz", "0" }, { "w:space", "0" }, { "w:color", "auto" } });
        AddXmlElement(tblBorders, "w:right", null, new Dictionary<string, string>() { { "w:val", "none" }, { "w:sz", "0" }, { "w:space", "0" }, { "w:color", "auto" } });
        AddXmlElement(tblBorders, "w:insideH", null, new Dictionary<string, string>() { { "w:val", "none" }, { "w:sz", "0" }, { "w:space", "0" }, { "w:color", "auto" } });
        AddXmlElement(tblBorders, "w:insideV", null, new Dictionary<string, string>() { { "w:val", "none" }, { "w:sz", "0" }, { "w:space", "0" }, { "w:color", "auto" } });
        AddXmlElement(tblPr, "w:tblLook", null, new Dictionary<string, string>() { { "w:val", "04A0" }, { "w:firstRow", "1" }, { "w:lastRow", "0" }, { "w:firstColumn", "1" }, { "w:lastColumn", "0" }, { "w:noHBand", "0" }, { "w:noVBand", "1" } });
        XmlNode tblGrid = AddXmlElement(tbl, "w:tblGrid", null, null);
        for (int i = 0; i < col1; i++)
        {
            AddXmlElement(tblGrid, "w:gridCol", null, null);
        }
        for (int i = 0; i < row1; i++)
        {
            XmlNode tr = AddXmlElement(tbl, "w:tr", null, new Dictionary<string, string>() { { "w:rsidR", "00A844B8" }, { "w:rsidTr", "00A844B8" } });//行
            for (int j = 0; j < col1; j++)
            {
                XmlNode tc = AddXmlElement(tr, "w:tc", null, null);//列
                XmlNode tcPr = AddXmlElement(tc, "w:tcPr", null, null);
                AddXmlElement(tcPr, "w:tcW", null, new Dictionary<string, string>() { { "w:w", "0" }, { "w:type", "auto" } });
                AddXmlElement(tc, "w:p", null, new Dictionary<string, string>() { { "w:rsidR", "00A844B8" }, { "w:rsidRDefault", "00A844B8" } });//内容

            }
        }
        return tbl;
    }

    /// <summary>
    /// 将每页的节点依次放入创建的表格单元格中
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="nodes"></param>
    /// <param name="row1"></param>
    /// <param name="col1"></param>
    private void SetContinueColRowXmlnode(XmlDocument doc, List<XmlNodeList> nodes, int row1, int col1)
    {
        try
        {
            // For page index n, the grid table is n / countPerPage, the row is (n % countPerPage)
            // / col1 and the column is the remainder of that division by col1. With 2 × 3 and n =
            // 7: table 1, row 0, column 1. Clones of the page's nodes are inserted in order before
            // the cell's first child.
            XmlNamespaceManager nm = GetNamespaceManager(doc);
            int n = 0;
            int countPerPage = row1 * col1;
            foreach (XmlNodeList mainRows in nodes)
            {
                int Page = (n + 1 + countPerPage - 1) / countPerPage - 1;//当前行所在的页数  
                int CurRowinPage = (n % countPerPage) / col1;//当前行在页内的行数
                int CurColinRow = (n % countPerPage) % col1;//当前列在行内的列数
                XmlNodeList tables = null;
                tables = doc.SelectNodes("//w:body/w:tbl[@main='1']", nm);
                XmlNode table = tables[Page];
                XmlNode tr = table.SelectNodes("./w:tr", nm)[CurRowinPage];
                XmlNode tc = tr.SelectNodes("./w:tc", nm)[CurColinRow];
                XmlNode mCloneNode = tc.FirstChild;
                foreach (XmlNode xn in mainRows)
                {
                    tc.InsertBefore(xn.Clone(), mCloneNode);
                }
                n++;
            }
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    #region 填充数据

    /// <summary>
    /// 基于DataTable的方法
    /// </summary>
    /// <param name="table"></param>
    /// <param name="isMax">是否把所有数据填充到指定每页行数*列数页面上</param>
    private void SetData(DataTable table, bool isMax = false)
    {
        // Each column name is a tag name, and each record is one set of values. Any "c_" column
        // switches to column cloning. The lookup of each bookmark also clears its content. A
        // column whose bookmark is not found maps to null; the text path skips null runs.
        CESEnum_TabStyle ct = CESEnum_TabStyle.byRow;
        Dictionary<string, XmlNode> dic = new Dictionary<string, XmlNode>();
        foreach (DataColumn dc in table.Columns)
        {
            if (dc.ColumnName.StartsWith("c_"))
            {
                ct = CESEnum_TabStyle.byCol;
            }
            dic.Add(dc.ColumnName, SearcheRangeBookMarkStart(NAME_PREFIX + dc.ColumnName));
        }
        // Column mode accepts at most 63 records; more throws before anything is filled.
        if (ct == CESEnum_TabStyle.byCol && table.Rows.Count > 63)
        {
            throw new Exception(ResourceExternal.Name(53144));
        }
        if (table.Rows.Count == 1)
        {
            ct = CESEnum_TabStyle.simple;
        }
        int i = 0;
        XmlNodeList list = null;
        // With isMax but no merge size, the body is stacked once per record
        // (SetContinueRowXmlNode) instead of being laid out in a page grid.
        bool isMatch = isMax && mergeR != null;
        List<XmlNodeList> pageNodeList = new List<XmlNodeList>();
        // A copy of the body taken before any change; it is used only to recover the w:sectPr
        // after SetContinueXmlDocNode empties the body.
        XmlNode currentBodyNode = MainXmlDocument.SelectSingleNode("//w:body", GetNamespaceManager(MainXmlDocument)).Clone();
        foreach (DataRow dr in table.Rows)
        {
            // Every record after the first first duplicates the current content, so the previous
            // values survive in the copy, and then overwrites the bookmark runs.
            if (i > 0)
            {
                if (isMax)
                {
                    if (isMatch)
                    {
                        SetContinuePageNode(MainXmlDocument, list, pageNodeList);//将body下的节点作为新的页
                    }
                    else
                    {
                        SetContinueRowXmlNode(MainXmlDocument, list);
                    }
                }
                else
                {
                    // i == 1 marks the first clone as the root, the only one that receives the
                    // range marker bookmark.
                    SetContinueXmlNode(dic, ct, i == 1);
                }
            }
            else
            {
                if (isMax)
                {
                    // Captured once, at the first record: every child of the body, including
                    // w:sectPr, which the copy helpers skip.
                    list = MainXmlDocument.SelectNodes("//w:body/*", GetNamespaceManager(MainXmlDocument));
                    if (isMatch)
                    {
                        SetContinuePageNode(MainXmlDocument, list, pageNodeList);
                    }
                }
            }
            foreach (string item in dic.Keys)
            {
                // Values that are not WordData are wrapped as strings; a DBNull cell therefore
                // prints as a single space.
                if (dr[item] is WordData)
                {
                    SetXmlNodeInnerText(dic, item, dr[item] as WordData);
                }
                else
                {
                    SetXmlNodeInnerText(dic, item, new WordData() { Val = dr[item], BaseType = CESEnum_BaseType.esBaseTypeString });
                }
            }
            i++;
        }

        // Rebuilds the body as grid tables and places the pages into their cells. Page 0 holds the
        // last record, so it is moved to the end to restore data order. The saved w:sectPr is then
        // appended again.
        if (isMatch && table.Rows.Count > 0)
        {
            SetContinueXmlDocNode(MainXmlDocument, table.Rows.Count, mergeR.Row, mergeR.Col);
            if (pageNodeList.Count > 1)
            {
                pageNodeList.Add(pageNodeList[0]);
                pageNodeList.RemoveAt(0);
            }
            SetContinueColRowXmlnode(MainXmlDocument, pageNodeList, mergeR.Row, mergeR.Col);
            XmlNode docbody = MainXmlDocument.SelectSingleNode("//w:body", GetNamespaceManager(MainXmlDocument));
            XmlNode sectPr = currentBodyNode.SelectSingleNode("//w:sectPr", GetNamespaceManager(MainXmlDocument));
            docbody.AppendChild(sectPr);
        }


    }

    //适合写入图片
    private void SetXmlNodeInnerText(Dictionary<string, XmlNode> dic, string item, WordData pic)
    {
        // Handles picture values; all other types go to the text overload. A picture path that
        // does not exist turns a picture run back into an empty text run. In a cell with set width
        // and height, the image is scaled to fit, written next to the source and used in its
        // place. The run is then given a drawing whose relationship, ids, names and extent are
        // filled in.
        if (pic.BaseType == CESEnum_BaseType.esBaseTypePic)
        {
            //有这个节点
            string imgPath = pic.Val == null ? "" : pic.Val.ToString();

            if (!File.Exists(imgPath))
            {
                if (dic[item].LastChild.Name == "w:drawing")//wp:drawing
                {
                    dic[item].RemoveChild(dic[item].LastChild);
                    AddXmlElement(dic[item], "w:t", null, null);
                }
                return;
            }
            XmlNamespaceManager nm = GetNamespaceManager(dic[item].OwnerDocument);
            int dpi = 96;
            Size imgSize = GetImgSize(imgPath, ref dpi);
            try
            {
                var tcWidth = 0;
                // Run, paragraph, cell: scaling applies only when the run's paragraph sits
                // directly in a w:tc.
                if (dic[item].ParentNode.ParentNode.Name == "w:tc")
                {
                    var tblRow = dic[item].ParentNode.ParentNode.SelectSingleNode("./w:tcPr/w:tcW", nm).Attributes["w:w"].Value;
                    // The row needs w:trPr/w:trHeight. Without it, or on any other failure in this
                    // block, the catch keeps the unscaled source image.
                    var tblRowHeight = dic[item].ParentNode.ParentNode.ParentNode.SelectSingleNode("./w:trPr/w:trHeight", nm).Attributes["w:val"].Value;
                    tcWidth = int.Parse(tblRow);
                    int trHeight = int.Parse(tblRowHeight);
                    if (tcWidth > 0 && trHeight > 0)
                    {
                        // Twips become pixels less a 2-pixel margin. A 2880 × 1440 twip cell at 96
                        // DPI gives 190 × 94. For a 400 × 100 image, selectX ≈ 2.105 > selectY ≈
                        // 1.064, so the width binds: 190 × 47.
                        double pct = GetDocRealSize(tcWidth);
                        double pcr = GetDocRealSize(trHeight);
                        pct = pct - 2;
                        pcr = pcr - 2;

                        int imgw, imgh;
                        imgw = imgSize.Width;
                        imgh = imgSize.Height;

                        var selectX = (double)imgw / (double)pct;
                        var selectY = (double)imgh / (double)pcr;

                        if (selectX >= selectY)
                        {
                            imgw = (int)pct;
                            imgh = (imgSize.Height * imgw) / imgSize.Width;
                        }
                        else
                        {
                            imgh = (int)pcr;
                            imgw = (imgSize.Width * imgh) / imgSize.Height;
                        }
                        // Extreme aspect ratios can round a side to zero, and the Bitmap needs at
                        // least 1 pixel.
                        if (imgw <= 0)
                        {
                            imgw = 1;
                        }
                        if (imgh <= 0)
                        {
                            imgh = 1;
                        }
                        Image img = Image.FromFile(imgPath);
                        Bitmap bp = new Bitmap(imgw, imgh);
                        Graphics g = Graphics.FromImage(bp);
                        g.Clear(Color.White);
                        g.DrawImage(img, 0, 0, imgw, imgh);
                        img.Dispose();
                        var name = "";
                        // The numeric name grows until free: if "417" is taken, the next try is
                        // "417_2", then "417_2_3".
                        var imgName = new Random().Next(0, 9999).ToString();
                        int j = 1;
                        while (File.Exists(string.Format("{0}{3}{1}{2}", Path.GetDirectoryName(imgPath), imgName, Path.GetExtension(imgPath), Path.DirectorySeparatorChar)))
                        {
                            j++;
                            imgName = imgName + "_" + j;
                        }
                        name = Path.GetDirectoryName(imgPath) + Path.DirectorySeparatorChar + imgName + Path.GetExtension(imgPath);
                        bp.Save(name);
                        // The scaled file stays on disk, and mPicDic points at it, so it must
                        // exist until the package is saved.
                        if (File.Exists(name))
                        {
                            imgPath = name;
                            imgSize = GetImgSize(imgPath, ref dpi);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            // A w:t in last position is swapped for a fresh drawing skeleton; a run that already
            // ends in a drawing keeps it and only has it updated.
            if (dic[item].LastChild.Name == "w:t")
            {
                XmlNode drawingNode = AddDrawing(dic[item].OwnerDocument);
                dic[item].RemoveChild(dic[item].LastChild);
                dic[item].AppendChild(drawingNode);
            }

            //向w:drawing添加节点
            string rId = AddPictureRelsPath(imgPath, dic[item].OwnerDocument.DocumentElement.Name, NAME_PREFIX + item); //向rels添加节点
            dic[item].SelectSingleNode(".//a:blip", nm).Attributes["r:embed"].Value = rId;
            XmlNode xNode1 = dic[item].SelectSingleNode(".//wp:docPr", nm);//docPr节点
            // Both ids come from the running counters, so they do not clash with ids already in
            // the document.
            xNode1.Attributes["id"].Value = GetIdMaxValue(DOCPR_ID).ToString();
            xNode1.Attributes["name"].Value = "PIC " + xNode1.Attributes["id"].Value;
            XmlNode xNode2 = dic[item].SelectSingleNode(".//pic:cNvPr", nm);//cNvPr节点
            xNode2.Attributes["id"].Value = GetIdMaxValue(CVPR_ID).ToString();
            xNode2.Attributes["name"].Value = Path.GetFileName(imgPath);
            //wp:extent节点
            XmlNode xNode3 = dic[item].SelectSingleNode(".//wp:extent", nm);
            // The extent uses the final image's pixel size and its horizontal DPI; a:xfrm/a:ext is
            // given the same values.
            xNode3.Attributes["cx"].Value = GetEmu(imgSize.Width, dpi).ToString();
            xNode3.Attributes["cy"].Value = GetEmu(imgSize.Height, dpi).ToString();
            //pic:spPr/a:xfrm/a:ext节点
            XmlNode xNode4 = dic[item].SelectSingleNode(".//a:xfrm/a:ext", nm);
            xNode4.Attributes["cx"].Value = xNode3.Attributes["cx"].Value;
            xNode4.Attributes["cy"].Value = xNode3.Attributes["cy"].Value;
        }
        else
        {
            SetXmlNodeInnerText(dic[item], pic);
        }
    }

    //向被替换的标签处添加文本
    private void SetXmlNodeInnerText(XmlNode node, WordData wd)
    {
        // A null run, meaning a bookmark that was not found, is ignored.
        if (node == null) { return; }
        XmlNamespaceManager nm = GetNamespaceManager(node.OwnerDocument);
        try
        {
            // Keeps a copy of the run's last child, removes every w:t and w:br, and puts the copy
            // back. The run then ends with one node that receives the value. Failures in this
            // cleanup are ignored.
            XmlNode save = node.LastChild.Clone();
            XmlNodeList list = node.SelectNodes("./w:t", nm);
            foreach (XmlNode item in list)
            {
                node.RemoveChild(item);
            }
            XmlNodeList list1 = node.SelectNodes("./w:br", nm);
            foreach (XmlNode item in list1)
            {
                node.RemoveChild(item);
            }
            node.AppendChild(save);
        }
        catch
        {
        }
        string val = "";
        // Null and empty values become one preserved space rather than an empty run.
        if (wd.Val == null)
        {
            node.LastChild.InnerText = " ";
            ((XmlElement)node.LastChild).SetAttribute("xml:space", "preserve");
            return;
        }
        if (String.IsNullOrEmpty(wd.Val.ToString()))
        {
            node.LastChild.InnerText = " ";
            ((XmlElement)node.LastChild).SetAttribute("xml:space", "preserve");
            return;
        }
        val = SetText(wd);
        node.LastChild.InnerText = val;
        string[] texts;
        XmlNode node1;
        // Text types are split on "\n" with empty pieces dropped, and each later piece goes after
        // a w:br in a copy of the text node: "a\n\nb" becomes "a", break, "b", losing the blank
        // line. Other types keep the whole string in one node.
        if (wd.BaseType == CESEnum_BaseType.esBaseTypeString || wd.BaseType == CESEnum_BaseType.esBaseTypeNText)
        {
            texts = val.Split(new string[] { "\n" }, StringSplitOptions.RemoveEmptyEntries);
            for (int i = 0; i < texts.Length; i++)
            {
                if (i == 0)
                {
                    AddXmlAttribute(node.LastChild, nm, new Dictionary<string, string>() { { "xml:space", "preserve" } });
                    node.LastChild.InnerText = texts[i];
                }
                else
                {
                    node1 = node.LastChild.Clone();
                    AddXmlAttribute(node1, nm, new Dictionary<string, string>() { { "xml:space", "preserve" } });
                    node1.InnerText = texts[i];
                    AddXmlElement(node, "w:br", null, null);
                    node.AppendChild(node1);
                }
            }
        }
    }

    /// <summary>
    /// 转化文本格式
    /// </summary>
    /// <param name="wd">数据，DataFormat为xml格式的自定义格式字符串</param>
    /// <returns></returns>
    public static string SetText(WordData wd)
    {
        // wd.Val must not be null, since ToString runs before the try; the callers screen null
        // first.
        object data = wd.Val;
        string retStr = data.ToString();
        try
        {
            // Without DataFormat, dates are cut at the first space: pureDate keeps the text before
            // it and pureTime the text after it.
            if (String.IsNullOrEmpty(wd.DataFormat))//无文本格式字符串
            {
                if (wd.BaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    if (wd.TimeFmt == CESEnum_TimeFmt.pureDate)
                    {
                        retStr = retStr.Split(' ')[0];
                    }
                    else if (wd.TimeFmt == CESEnum_TimeFmt.pureTime)
                    {
                        retStr = retStr.Split(' ')[1];
                    }
                }
                return retStr;
            }
            // DataFormat is XML whose root/numeral element carries the settings. Each attribute is
            // read through Pubfunc.getNodeAttr with the fallback given here. Any exception, such
            // as bad XML, a non-DateTime value or a date without a time part, leaves retStr as
            // computed so far.
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(wd.DataFormat);
            XmlElement rootEle = (XmlElement)doc.SelectSingleNode("root/numeral");
            CESEnum_FontClass type = (CESEnum_FontClass)Pubfunc.getNodeAttr(rootEle, "class", 0);
            int digits = Pubfunc.getNodeAttr(rootEle, "digits", 0);
            bool thousand = (Pubfunc.getNodeAttr(rootEle, "thousand", 0) == 1);
            CESEnum_FontDateTimeType dataType = (CESEnum_FontDateTimeType)Pubfunc.getNodeAttr(rootEle, "dataType", 0);
            CESEnum_FontTimeType timeType = (CESEnum_FontTimeType)Pubfunc.getNodeAttr(rootEle, "timeType", 0);
            string customType = Pubfunc.getNodeAttr(rootEle, "customType", "");

            switch (type)
            {
                case CESEnum_FontClass.Numerial:
                    {
                        GetFormatedNumStr(ref retStr, digits, thousand);
                        break;
                    }
                case CESEnum_FontClass.DateTime:
                    {
                        retStr = GetDate(data, dataType);
                        break;
                    }
                case CESEnum_FontClass.Time:
                    {
                        retStr = GetTime(data, timeType);
                        break;
                    }
                case CESEnum_FontClass.Custom:
                    {
                        //自定义格式
                        retStr = ESCustomFormat.Format(retStr, customType);
                        break;
                    }
            }
        }
        catch
        {
        }

        return retStr;
    }

    #region 格式化相关

    /// <summary>
    /// 格式化数字类型的文本
    /// </summary>
    /// <param name="str">数字型字符串</param>
    /// <param name="digits">小数位</param>
    /// <param name="thousand">是否区分千分位</param>
    private static void GetFormatedNumStr(ref string str, int digits, bool thousand)
    {
        // Text that Pubfunc.IsNumeric rejects is returned unchanged. digits = 2 with thousand
        // gives "###,##0.00", so 1234.5 prints as "1,234.50" under a culture that uses these
        // separators. With digits = 0 the value is rounded to an integer.
        if (!Pubfunc.IsNumeric(str)) { return; }
        string formatStr = "";
        string digitStr = "";
        if (digits > 0)
        {
            digitStr = "." + string.Empty.PadLeft(digits, '0');
        }
        if (thousand)
        {
            formatStr = "###,##0" + digitStr;
        }
        else
        {
            formatStr = "0" + digitStr;
        }
        str = double.Parse(str).ToString(formatStr);
    }

    private static string GetDate(object data, CESEnum_FontDateTimeType dateType)
    {
        string result = "";

        // data must be a DateTime; another type throws here, and SetText swallows it. In .NET
        // custom formats, "/" and ":" stand for the current culture's separators.
        DateTime time = (DateTime)data;
        switch (dateType)
        {
            case CESEnum_FontDateTimeType.Format1:
                result = time.ToString("yyyy/M/dd");
                break;
            case CESEnum_FontDateTimeType.Format2:
                result = time.ToString("yy/M/dd");
                break;
            case CESEnum_FontDateTimeType.Format3:
                result = time.ToString("M/dd");
                break;
            case CESEnum_FontDateTimeType.Format4:
                result = time.ToString("M/dd/yy");
                break;
            case CESEnum_FontDateTimeType.Format5:
                // The month abbreviation comes from GetEngMonth, so it is English whatever the
                // culture.
                result = time.ToString("dd") + "-" + GetEngMonth(time.Month) + "-" + time.ToString("yy");
                break;
            case CESEnum_FontDateTimeType.Format6:
                result = time.ToString("yyyy年M月dd日");
                break;
            case CESEnum_FontDateTimeType.Format7:
                result = time.ToString("yyyy/M/dd H:mm:ss");
                break;
            case CESEnum_FontDateTimeType.Format8:
                result = time.ToString("yyyy/M");
                break;
            case CESEnum_FontDateTimeType.Format9:
                result = time.ToString("yyyy年M月");
                break;
            default:
                result = time.ToLongDateString();
                break;
        }
        return result;
    }

    private static string GetEngMonth(int month)
    {
        string result = "";
        // Months 1 to 12 map to three-letter names; any other value gives "".
        switch (month)
        {
            case 1:
                result = "Jan";
                break;
            case 2:
                result = "Feb";
                break;
            case 3:
                result = "Mar";
                break;
            case 4:
                result = "Apr";
                break;
            case 5:
                result = "May";
                break;
            case 6:
                result = "Jun";
                break;
            case 7:
                result = "Jul";
                break;
            case 8:
                result = "Aug";
                break;
            case 9:
                result = "Sep";
                break;
            case 10:
                result = "Oct";
                break;
            case 11:
                result = "Nov";
                break;
            case 12:
                result = "Dec";
                break;
        }
        return result;
    }

    private static string GetTime(object data, CESEnum_FontTimeType timeType)
    {
        string result = "";

        DateTime time = (DateTime)data;
        switch (timeType)
        {
            case CESEnum_FontTimeType.Format1:
                result = time.ToString("H:mm");
                break;
            case CESEnum_FontTimeType.Format2:
                // AM/PM is chosen from Hour, not from the culture's designators: 13:05 gives "1:05
                // PM".
                result = time.ToString("h:mm") + " " + (time.Hour >= 12 ? "PM" : "AM");
                break;
            case CESEnum_FontTimeType.Format3:
                result = time.ToString("H:mm:ss");
                break;
            case CESEnum_FontTimeType.Format4:
                result = time.ToString("h:mm:ss") + " " + (time.Hour >= 12 ? "PM" : "AM");
                break;
            case CESEnum_FontTimeType.Format5:
                result = time.ToString("H时mm分");
                break;
            case CESEnum_FontTimeType.Format6:
                result = time.ToString("H时mm分ss秒");
                break;
            case CESEnum_FontTimeType.Format7:
                // The morning or afternoon word comes before the 12-hour time; Format8 adds
                // seconds.
                result = (time.Hour >= 12 ? "下午" : "上午") + " " + time.ToString("h:mm");
                break;
            case CESEnum_FontTimeType.Format8:
                result = (time.Hour >= 12 ? "下午" : "上午") + " " + time.ToString("h:mm:ss");
                break;
            default:
                result = time.ToLongTimeString();
                break;
        }
        return result;
    }
    #endregion

    /// <summary>
    /// 基于字典数据的方法
    /// </summary>
    /// <param name="data"></param>
    /// <param name="isMax">是否需要将横列值以每页规定行列的方式输出到主文档</param>
    private void SetData(Dictionary<string, Dictionary<string, object>> data, bool isMax = false)
    {
        // Each outer key becomes a DataTable with one WordData column per inner key. Each inner
        // value must be an ArrayList of WordData, one item per record. Rows are created as items
        // arrive, so a shorter list leaves DBNull cells, which print as a space. After filling,
        // the data may be stored, and isMax runs remove all ES_ bookmarks.
        DataSet set = new DataSet();
        foreach (string table in data.Keys)
        {
            //从数据填充设置数据表
            DataTable dt = new DataTable();
            dt.TableName = table.ToString();
            // The text after the last '|' decides single-record mode: for "Main|1" with isMax
            // false, only the first item of each list is used.
            string num = table.ToString().Substring(table.ToString().LastIndexOf('|') + 1);
            bool isClockMark = (num == "1" && !isMax);
            Dictionary<string, object> tagTable = data[table];
            foreach (var name in tagTable.Keys)
            {
                dt.Columns.Add(name.ToString(), typeof(WordData));
            }
            foreach (var tagValue in tagTable.Keys)
            {
                ArrayList arrayList = tagTable[tagValue] as ArrayList;
                for (int i = 0; i < (isClockMark ? 1 : arrayList.Count); i++)
                {
                    if (dt.Rows.Count < i + 1)
                    {
                        dt.Rows.Add(dt.NewRow());
                    }
                    dt.Rows[i][tagValue.ToString()] = arrayList[i] as WordData;
                }
            }
            set.Tables.Add(dt);
        }
        SetData(set, isMax);
        SaveData2DB(set);
        if (isMax)
        {
            RemoveBookmarks();
        }
    }

    /// <summary>
    /// 基于DataSet的方法,可对循环单元标签数组赋值
    /// </summary>
    /// <param name="dataSet"></param>
    /// <param name="isMax"></param>
    private void SetData(DataSet dataSet, bool isMax = false)
    {
        //更新书签的起始id值
        GetIdMaxValue();
        //清空数据集中不存在的书签内容
        AddStaticBookmark(dataSet);
        //更新关系及图片的id最大值
        GetResMaxId();
        //循环体模版填充
        if (isMax)
        {
            //仅填充第一个表
            if (dataSet.Tables.Count > 0)
            {
                SetData(dataSet.Tables[0], true);
            }
        }
        else
        {
            foreach (DataTable item in dataSet.Tables)
            {
                SetData(item, false);
            }


        }
    }

    public void SaveData2DB(DataSet ds)
    {
        // Connect receives st with two empty strings, then SaveWordTmpData gets RtId and the data
        // set.
        if (!this.SaveData)
        {
            return;
        }
        cESM m = new cESM();
        m.Connect(st, "", "");
        m.SaveWordTmpData(RtId, ds);
    }

    /// <summary>
    /// 在各标签位置添加书签
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="wordNLocationList"></param>
    /// <param name="nm"></param>
    private void SetContinueXmlNode(XmlDocument doc, List<WordNLocation> wordNLocationList, XmlNamespaceManager nm)
    {
        // The start and end mark templates are built once and cloned for each tag. Each tag gets
        // the next bookmark id, so start and end share it.
        XmlElement startPoint = doc.CreateElement("w:bookmarkStart", nm.LookupNamespace("w"));
        startPoint.Attributes.Append(doc.CreateAttribute("w:id", nm.LookupNamespace("w")));
        startPoint.Attributes.Append(doc.CreateAttribute("w:name", nm.LookupNamespace("w")));
        XmlElement endPoint = doc.CreateElement("w:bookmarkEnd", nm.LookupNamespace("w"));
        endPoint.Attributes.Append(doc.CreateAttribute("w:id", nm.LookupNamespace("w")));
        XmlNode node = null;
        foreach (WordNLocation location in wordNLocationList)
        {
            //定义变量
            string markName = NAME_PREFIX + location.Name;
            int markId = GetIdMaxValue(MARK_ID);

            //标签起始位置不在节点起始位置
            if (location.StartIndex > 0)//需要拆分标签左节点
            {
                node = location.StartNode.ParentNode.Clone();
                node.SelectSingleNode("./w:t", nm).InnerText = location.StartNode.InnerText.Substring(location.StartIndex);
                location.StartNode.InnerText = location.StartNode.InnerText.Substring(0, location.StartIndex);
                location.StartNode.ParentNode.ParentNode.InsertAfter(node, location.StartNode.ParentNode);
                if (location.StartNode == location.EndNode)
                {
                    location.EndNode = location.StartNode.ParentNode.NextSibling.SelectSingleNode("./w:t", nm);
                    location.EndIndex = location.EndIndex - location.StartIndex;
                }
                location.StartNode = location.StartNode.ParentNode.NextSibling.SelectSingleNode("./w:t", nm);
                location.StartIndex = 0;
            }
            //添加起始节点
            node = startPoint.Clone();
            node.Attributes["w:id"].Value = markId.ToString();
            node.Attributes["w:name"].Value = markName;
            // Whole runs are cloned, so the split pieces keep the run formatting.
            location.StartNode.ParentNode.ParentNode.InsertBefore(node, location.StartNode.ParentNode);

            //是否有必要拆分标签右节点
            if (location.EndNode.InnerText.Length > location.EndIndex)
            {
                node = location.EndNode.ParentNode.Clone();
                node.SelectSingleNode("./w:t", nm).InnerText = location.EndNode.InnerText.Substring(location.EndIndex);
                location.EndNode.InnerText = location.EndNode.InnerText.Substring(0, location.EndIndex);
                location.EndNode.ParentNode.ParentNode.InsertAfter(node, location.EndNode.ParentNode);
                location.EndIndex = location.EndNode.InnerText.Length;
            }
            node = endPoint.Clone();
            node.Attributes["w:id"].Value = markId.ToString();
            location.EndNode.ParentNode.ParentNode.InsertAfter(node, location.EndNode.ParentNode);
        }
    }

    /// <summary>
    /// 清空数据集中不存在对应列的书签内容
    /// </summary>
    /// <param name="dataSet"></param>
    private void AddStaticBookmark(DataSet dataSet)
    {
        // Collects the ES_ name of every column in every table, then blanks each ES_ bookmark
        // without data. Body paragraphs, paragraphs in tables at any depth, and header and footer
        // paragraphs are covered. Tags without data show a space instead of their marker text, and
        // the bookmarks stay.
        List<string> markNames = new List<string>();
        foreach (DataTable item in dataSet.Tables)
        {
            foreach (DataColumn item1 in item.Columns)
            {
                markNames.Add(NAME_PREFIX + item1.ColumnName);
            }
        }
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        foreach (XmlNode node in doc.SelectNodes("//w:body/w:p", nm))
        {
            SetStaticBookMark(doc, node, nm, markNames);
        }
        //检索表格
        foreach (XmlNode node in doc.SelectNodes(".//w:tbl", nm))
        {
            foreach (XmlNode trNode in node.SelectNodes("./w:tr/w:tc/w:p", nm))
            {
                SetStaticBookMark(doc, trNode, nm, markNames);
            }
        }
        string[] headerFooterPaths = new string[] { HEADER1_PATH, HEADER2_PATH, HEADER3_PATH, FOOTER1_PATH, FOOTER2_PATH, FOOTER3_PATH };
        foreach (var hfp in headerFooterPaths)
        {
            XmlDocument hf = GetXmlDoucment(hfp);
            if (hf != null)
            {
                var hdnm = GetNamespaceManager(hf);
                foreach (XmlNode node in hf.SelectNodes("//w:p", nm))
                {
                    SetStaticBookMark(hf, node, hdnm, markNames);
                }
            }
        }
    }

    /// <summary>
    /// 将段落中不在markNames内的书签范围内容清空
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="node"></param>
    /// <param name="nm"></param>
    /// <param name="markNames"></param>
    private void SetStaticBookMark(XmlDocument doc, XmlNode node, XmlNamespaceManager nm, List<string> markNames)
    {
        // Same clearing as SearcheRangeBookMarkStart, applied to every unlisted ES_ bookmark in
        // the paragraph. A start mark with no following sibling is skipped.
        XmlNode startNode;
        XmlNode endNode;
        foreach (XmlNode item1 in node.SelectNodes("./w:bookmarkStart[starts-with(@w:name,'" + NAME_PREFIX + "')]", nm))
        {
            string markName = Pubfunc.getNodeAttr(item1, "w:name", "");
            if (!markNames.Contains(markName))
            {
                startNode = item1;
                endNode = node.SelectSingleNode("./w:bookmarkEnd[@w:id='" + startNode.Attributes["w:id"].Value + "']", nm);
                XmlNode wNode = startNode.NextSibling;
                if (wNode == null)
                {
                    continue;
                }
                while (wNode.Name != "w:r") { wNode = wNode.NextSibling; }
                if (wNode.LastChild.Name == "w:drawing")
                {
                    wNode.RemoveChild(wNode.LastChild);
                    AddXmlElement(wNode, "w:t", null, null);
                }
                wNode.SelectSingleNode("./w:t", nm).InnerText = " ";
                ((XmlElement)wNode.SelectSingleNode("./w:t", nm)).SetAttribute("xml:space", "preserve");


                //移除书签范围内其余的节点
                startNode = wNode.NextSibling;
                while (startNode != endNode)
                {
                    startNode = startNode.NextSibling;
                    if (startNode == null) { break; }
                    if (startNode.PreviousSibling.Name != "w:bookmarkStart" && startNode.PreviousSibling.Name != "w:bookmarkEnd")
                    {
                        startNode.PreviousSibling.ParentNode.RemoveChild(startNode.PreviousSibling);
                    }
                }
            }
        }
    }

    /// <summary>
    /// 移除所有以ES_开头的书签
    /// </summary>
    private void RemoveBookmarks()
    {
        // Removes every ES_ bookmark pair in the main document, its tables at any depth, and the
        // headers and footers; the text inside stays.
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        foreach (XmlNode node in doc.SelectNodes("//w:body/w:p", nm))
        {
            RemoveBookmarks(doc, node, nm);
        }
        //检索表格
        foreach (XmlNode node in doc.SelectNodes(".//w:tbl", nm))
        {
            foreach (XmlNode trNode in node.SelectNodes("./w:tr/w:tc/w:p", nm))
            {
                RemoveBookmarks(doc, trNode, nm);
            }
        }
        string[] headerFooterPaths = new string[] { HEADER1_PATH, HEADER2_PATH, HEADER3_PATH, FOOTER1_PATH, FOOTER2_PATH, FOOTER3_PATH };
        foreach (var hfp in headerFooterPaths)
        {
            XmlDocument hf = GetXmlDoucment(hfp);
            if (hf != null)
            {
                var hdnm = GetNamespaceManager(hf);
                foreach (XmlNode node in hf.SelectNodes("//w:p", nm))
                {
                    RemoveBookmarks(hf, node, hdnm);
                }
            }
        }
    }

    private void RemoveBookmarks(XmlDocument doc, XmlNode node, XmlNamespaceManager nm)
    {
        XmlNode startNode;
        XmlNode endNode;
        foreach (XmlNode item1 in node.SelectNodes("./w:bookmarkStart[starts-with(@w:name,'" + NAME_PREFIX + "')]", nm))
        {
            startNode = item1;
            // The end mark is looked for in the same paragraph first, then anywhere in the
            // document by id.
            endNode = node.SelectSingleNode("./w:bookmarkEnd[@w:id='" + startNode.Attributes["w:id"].Value + "']", nm);
            if (endNode == null)
            {
                endNode = doc.DocumentElement.SelectSingleNode("//w:bookmarkEnd[@w:id='" + startNode.Attributes["w:id"].Value + "']", nm);
                if (endNode != null)
                {
                    endNode.ParentNode.RemoveChild(endNode);
                }
            }
            else
            {
                node.RemoveChild(endNode);
            }
            node.RemoveChild(startNode);
        }
    }

    #endregion

    #region 转化方法
    public static bool WordToPdf(string source, string target)
    {
        // Uses late-bound COM automation through a ProgID. An unregistered ProgID gives a null
        // type, and CreateInstance then throws, ending in false. Any existing target is deleted
        // first, so a failed export leaves no file at target. The document is closed and the
        // application quits whether or not the export worked.
        try
        {
            if (File.Exists(target))
            {
                File.Delete(target);
            }
            Type wordType = Type.GetTypeFromProgID("Word.Application");
            object worder = Activator.CreateInstance(wordType);
            bool retVal = true;
            object doc = null;
            try
            {
                object docs = wordType.InvokeMember("Documents", BindingFlags.GetProperty, null, worder, new object[] { });
                doc = docs.GetType().InvokeMember("Open", BindingFlags.InvokeMethod, null, docs, new object[] { source });
                doc.GetType().InvokeMember("ExportAsFixedFormat", BindingFlags.InvokeMethod, null, doc, new object[] { target, 17 });
            }
            catch
            {
                retVal = false;
            }
            if (doc != null)
            {
                doc.GetType().InvokeMember("Close", BindingFlags.InvokeMethod, null, doc, new object[] { });
            }
            try
            {
                wordType.InvokeMember("Quit", BindingFlags.InvokeMethod, null, worder, new object[] { });
            }
            catch
            {
            }
            return retVal;
        }
        catch (Exception)
        {
            return false;
        }
    }

    public static bool WordToDocx(string source, string target)
    {
        // Same pattern as WordToPdf, using SaveAs with the given format argument. A failing Quit
        // is caught by the outer handler and also returns false.
        try
        {
            if (File.Exists(target))
            {
                File.Delete(target);
            }
            Type wordType = Type.GetTypeFromProgID("Word.Application");
            object worder = Activator.CreateInstance(wordType);
            bool retVal = true;
            try
            {
                object docs = wordType.InvokeMember("Documents", BindingFlags.GetProperty, null, worder, new object[] { });
                object doc = docs.GetType().InvokeMember("Open", BindingFlags.InvokeMethod, null, docs, new object[] { source });
                doc.GetType().InvokeMember("SaveAs", BindingFlags.InvokeMethod, null, doc, new object[] { target, 12 });
                doc.GetType().InvokeMember("Close", BindingFlags.InvokeMethod, null, doc, new object[] { });
            }
            catch
            {
                retVal = false;
            }
            wordType.InvokeMember("Quit", BindingFlags.InvokeMethod, null, worder, new object[] { });
            return retVal;
        }
        catch (Exception)
        {
            return false;
        }
    }
    #endregion

    /// <summary>
    /// 转换输出文件
    /// </summary>
    /// <param name="tmpWord">模板对象</param>
    /// <param name="data">数据集</param>
    /// <param name="outPath">输出路径</param>
    /// <param name="st"></param>
    /// <param name="saveData">是否保存数据</param>
    /// <returns></returns>
    public static int FillDataToWord(ESTmpWord tmpWord, Dictionary<string, Dictionary<string, object>> data, string outPath, CESTypeConnState st, bool saveData = true)
    {
        // The sub-template is used only when it is set and CustomSubTmp is on.
        string tempPath = String.IsNullOrEmpty(tmpWord.SubTmpFile) || !tmpWord.CustomSubTmp ? tmpWord.TmpFile : tmpWord.SubTmpFile;
        CESEnum_ExportFileType type = tmpWord.ExportFileType;
        bool isMax = tmpWord.MailMerge;
        int row = tmpWord.MergeRow;
        int col = tmpWord.MergeCol;
        string wordPath = tempPath;
        // For PdfOnly, the filled file goes to outPath's folder and base name with
        // tmpWord.FileExt(true) as extension, and is deleted after conversion.
        string savePath = type == CESEnum_ExportFileType.PdfOnly ? Path.GetDirectoryName(outPath) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(outPath) + tmpWord.FileExt(true) : outPath;
        if (!XmlWord.IsOpenXml(wordPath))//非OpenXml
        {
            // A template that is not OpenXml is first converted to "<template>_tmp.docx" beside
            // it; that copy is deleted after filling.
            if (!WordToDocx(tempPath, tempPath + "_tmp.docx"))
            {
                return -1;
            }
            wordPath = wordPath + "_tmp.docx";
        }
        // Leaving the using block closes the zip before the temporary copy is deleted or
        // converted.
        using (XmlWord xw = new XmlWord(wordPath))
        {
            xw.SetMergeRowCol(row, col);
            xw.RtId = tmpWord.RtId;
            xw.st = st;
            xw.SaveData = saveData;
            xw.SetData(data, isMax);
            xw.Save(savePath);
        }
        if (wordPath != tempPath)
        {
            File.Delete(wordPath);
        }
        // Returns 1 on success, -1 when the DOCX conversion fails, and -2 when the PDF export
        // fails (the filled document is deleted in that case).
        if (type == CESEnum_ExportFileType.PdfOnly || type == CESEnum_ExportFileType.All)
        {
            string pdfPath = Path.GetDirectoryName(outPath) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(outPath) + ".pdf";
            if (!WordToPdf(savePath, pdfPath))
            {
                if (File.Exists(savePath))
                {
                    File.Delete(savePath);
                }
                return -2;
            }
            if (type == CESEnum_ExportFileType.PdfOnly)
            {
                File.Delete(savePath);
            }
        }
        return 1;
    }

    public XmlWord(Stream stream)
    {
        // FilePath stays empty, so Save(string) with a real path always writes a new file, while
        // Save() updates the zip over this stream.
        this.FilePath = String.Empty;
        this.ZFile = new ZipFile(stream);
    }

    /// <summary>
    /// 判断是否为OpenXml类型
    /// </summary>
    /// <param name="stream">判断的数据流</param>
    /// <returns></returns>
    public static bool IsOpenXml(Stream stream)
    {
        // The input counts as OpenXml only if it contains an entry named exactly
        // word/document.xml; input that cannot be read as a zip gives false.
        try
        {
            using (ZipFile zf = new ZipFile(stream))
            {
                foreach (ZipEntry ze in zf)
                {
                    if (ze.Name == "word/document.xml")
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 判断是否为OpenXml类型
    /// </summary>
    /// <param name="path">判断的路径</param>
    /// <returns></returns>
    public static bool IsOpenXml(string path)
    {
        // Same test as the stream overload, applied to a file path.
        try
        {
            using (ZipFile zf = new ZipFile(path))
            {
                foreach (ZipEntry ze in zf)
                {
                    if (ze.Name == "word/document.xml")
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获得对应type类型的id最大值并加一
    /// </summary>
    /// <param name="type"></param>
    private int GetIdMaxValue(string type)
    {
        // Pre-increments: a counter at 7 returns 8 and stores 8. An unseeded type returns -1 and
        // stores nothing.
        if (mResMaxId.ContainsKey(type))
        {
            return ++mResMaxId[type];
        }
        return -1;
    }

    /// <summary>
    /// 若putId小于mResMaxId对应的值则返回，否则赋值
    /// </summary>
    /// <param name="type"></param>
    /// <param name="putId"></param>
    private void SetIdMaxValue(string type, int putId)
    {
        // Only raises a counter, never lowers it. Reseeding from the document, as MakeDataDefine
        // and SetData both do, can therefore never hand out a number twice.
        if (mResMaxId.ContainsKey(type))
        {
            if (mResMaxId[type] < putId)
            {
                mResMaxId[type] = putId;
            }
        }
        else
        {
            mResMaxId.Add(type, putId);
        }
    }

    /// <summary>
    /// 更新关联文件(当要添加图片时)
    /// </summary>
    /// <param name="path">图片路径</param>
    /// <param name="tag">所在文档的根节点名</param>
    /// <param name="markName">书签名</param>
    /// <returns></returns>
    private string AddPictureRelsPath(string path, string tag, string markName)
    {
        // For w:hdr and w:ftr roots, the rels path must have been recorded for this bookmark by
        // the lookup; the indexer throws otherwise. An absent rels entry is created with an empty
        // Relationships root. The file is committed straight into the package ZFile was opened on,
        // through a temporary file built from st.loginInfo.workDir, and is then loaded.
        string type = "";
        XmlDocument relsDoc = null;
        if (tag.ToLower() == "w:hdr" || tag.ToLower() == "w:ftr")//页眉或页脚
        {
            type = mRelsPathDic[markName];
        }
        else
        {
            type = DOCUMENT_RELS_PATH;
        }
        relsDoc = GetXmlDoucment(type);
        if (relsDoc == null)
        {
            ZFile.BeginUpdate();
            string filename = Pubfunc.FileSpec(st.loginInfo.workDir, "xxx.xml.rels");
            var bytes1 = Encoding.Default.GetBytes(@"<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""></Relationships>".ToCharArray());
            var fs = File.Create(filename);
            fs.Write(bytes1, 0, bytes1.Length);
            fs.Flush();
            fs.Position = 0;
            Writer(ZFile, type, fs);
            ZFile.CommitUpdate();
            // The temporary file is closed only after the commit, because the zip reads it during
            // CommitUpdate.
            fs.Close();
            if (File.Exists(filename))
            {
                File.Delete(filename);//关闭之后删除
            }
            relsDoc = GetXmlDoucment(type);
        }
        // GetResMaxId seeds the counters one past the highest existing values, and each call
        // pre-increments again. With rId5 and image3 as the highest existing values, the first
        // picture gets rId7 and media/image5.
        int rId = GetIdMaxValue(REL_ID);
        int picId = GetIdMaxValue(REL_PIC_ID);
        string swap1 = "rId" + rId;
        string swap2 = "media/image" + picId + Path.GetExtension(path);
        AddXmlElement(relsDoc.DocumentElement, "Relationship", null, new Dictionary<string, string>() { { "Id", swap1 }, { "Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/image" }, { "Target", swap2 } });
        // The zip entry path is the relationship target prefixed with "word/", which is how Writer
        // later names the picture in the package.
        if (!mPicDic.ContainsKey("word/" + swap2))
        {
            mPicDic.Add("word/" + swap2, path);
        }
        var fileExt = Path.GetExtension(path).TrimStart('.');
        AddExtToTypeContentRelToRels(fileExt);
        return swap1;
    }

    private void GetIdMaxValue()
    {
        // Only the main document's bookmarks are scanned, and ids that are not all digits are
        // ignored; with none found the counter is seeded at 0.
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        int maxId = 0;
        foreach (XmlAttribute att in doc.SelectNodes("//w:bookmarkStart/@w:id", nm))
        {
            if (Regex.IsMatch(att.Value, @"^\d+$") && int.Parse(att.Value) > maxId)
            {
                maxId = int.Parse(att.Value);
            }
        }
        SetIdMaxValue(MARK_ID, maxId);
    }

    private void GetResMaxId()
    {
        // The maxima are not reset between rels entries, and each existing entry adds one more
        // through ++. Two rels entries whose highest rId is 3 seed REL_ID at 4 and then at 5.
        // Loading these entries caches them, so they are written back on save.
        int relsMaxRid = 0;
        int relsMaxPicId = 0;
        Match m = null;
        XmlDocument relsDoc = null;
        string[] anotherPaths = new string[] { HEADER1_RELS_PATH, HEADER2_RELS_PATH, HEADER3_RELS_PATH, FOOTER1_RELS_PATH, FOOTER2_RELS_PATH, FOOTER3_RELS_PATH };
        var posList = new List<string>() { DOCUMENT_RELS_PATH };
        posList.AddRange(anotherPaths);
        foreach (string path in posList)
        {
            relsDoc = GetXmlDoucment(path);
            if (relsDoc != null)
            {
                m = null;
                foreach (XmlNode node in relsDoc.DocumentElement.ChildNodes)
                {
                    string val1 = node.Attributes["Id"].Value;
                    string val2 = node.Attributes["Target"].Value;
                    if ((m = Regex.Match(val1, @"^rId(?<v>\d+)$")).Success && int.Parse(m.Result("${v}")) > relsMaxRid)
                    {
                        relsMaxRid = int.Parse(m.Result("${v}"));
                    }
                    if ((m = Regex.Match(val2, @"^media/image(?<v>\d+)\.(\w+)$")).Success && int.Parse(m.Result("${v}")) > relsMaxPicId)
                    {
                        relsMaxPicId = int.Parse(m.Result("${v}"));
                    }
                }
                SetIdMaxValue(REL_ID, ++relsMaxRid);
                SetIdMaxValue(REL_PIC_ID, ++relsMaxPicId);
            }
        }

        //遍历每一个文档对应的max值
        string[] strs = new string[] { DOCUMENT_PATH, HEADER1_PATH, HEADER2_PATH, HEADER3_PATH, FOOTER1_PATH, FOOTER2_PATH, FOOTER3_PATH };
        // docPr and cNvPr counters are raised from the main document and every existing header and
        // footer.
        foreach (string item in strs)
        {
            relsDoc = GetXmlDoucment(item);
            if (relsDoc != null)
            {
                GetPicIdMaxValue(relsDoc);
            }
        }
    }

    private void GetPicIdMaxValue(XmlDocument relsDoc)
    {
        XmlNamespaceManager nm = GetNamespaceManager(relsDoc);
        int docPrMaxValue = 0;
        int cNvPrMaxValue = 0;
        // An XPath failure, for example a prefix not declared on the root element, is swallowed
        // and leaves that maximum at 0, which SetIdMaxValue never uses to lower a counter.
        try
        {
            foreach (XmlAttribute att1 in relsDoc.SelectNodes("//wp:docPr/@id", nm))
            {
                if (Regex.IsMatch(att1.Value, @"^\d+$") && int.Parse(att1.Value) > docPrMaxValue)
                {
                    docPrMaxValue = int.Parse(att1.Value);
                }
            }
        }
        catch
        {
        }
        SetIdMaxValue(DOCPR_ID, docPrMaxValue);
        try
        {
            foreach (XmlAttribute att2 in relsDoc.SelectNodes("//pic:cNvPr/@id", nm))
            {
                if (Regex.IsMatch(att2.Value, @"^\d+$") && int.Parse(att2.Value) > cNvPrMaxValue)
                {
                    cNvPrMaxValue = int.Parse(att2.Value);
                }
            }
        }
        catch
        {
        }
        SetIdMaxValue(CVPR_ID, cNvPrMaxValue);
    }

    /// <summary>
    /// 添加默认扩展
    /// </summary>
    /// <param name="text">文件扩展名</param>
    /// <returns></returns>
    private void AddExtToTypeContentRelToRels(string text)//对新增扩展和对应的ContentType在Types进行更新
    {
        // On first use, the Extension values from [Content_Types].xml are loaded in lower case. A
        // new extension gets a Default entry with ContentType "image/" plus the lower-case
        // extension, so "PNG" becomes "image/png". The Extension attribute keeps the case it was
        // given.
        if (mExtList.Count == 0)
        {
            XmlDocument type = GetXmlDoucment(TYPE_PATH);
            XmlNamespaceManager nm = GetNamespaceManager(type);
            foreach (XmlAttribute xa in type.SelectNodes("//*/@Extension", nm))
            {
                mExtList.Add(xa.Value.ToLower());
            }
        }
        if (mExtList.Contains(text.ToLower()))
        {
            return;
        }
        mExtList.Add(text.ToLower());
        XmlDocument type1 = GetXmlDoucment(TYPE_PATH);
        XmlElement rootElement = type1.DocumentElement;
        AddXmlElement(rootElement, "Default", null, new Dictionary<string, string>() { { "Extension", text }, { "ContentType", "image/" + text.ToLower() } });
    }

    private List<String> mExtList = new List<string>();

    /// <summary>
    /// 往parentNode节点上附加一个子节点
    /// </summary>
    /// <param name="parentNode"></param>
    /// <param name="name"></param>
    /// <param name="ns"></param>
    /// <param name="dic">属性</param>
    /// <returns></returns>
    private XmlNode AddXmlElement(XmlNode parentNode, string name, string ns = null, Dictionary<string, string> dic = null)
    {
        // When a namespace is given and its prefix is unknown, the prefix is registered on the
        // cached manager. Later elements with that prefix then resolve without passing it again,
        // as AddDrawing does for "a:" after "a:graphic". With a namespace, the name must contain
        // ':'.
        XmlNamespaceManager nm = GetNamespaceManager(parentNode.OwnerDocument);
        if (ns != null && !nm.HasNamespace(name.Substring(0, name.IndexOf(":"))))
        {
            nm.AddNamespace(name.Substring(0, name.IndexOf(":")), ns);
        }
        XmlNode retNode = parentNode.AppendChild(CreateNode(parentNode.OwnerDocument, nm, name, ns));
        if (dic != null)
        {
            AddXmlAttribute(retNode, nm, dic);
        }
        return retNode;
    }

    private XmlNode CreateNode(XmlDocument doc, XmlNamespaceManager nm, string name, string ns = null)
    {
        // A prefixed name always takes its namespace from the manager, overriding the ns argument.
        // An unprefixed name uses ns or the manager's default namespace.
        if (ns == null)
        {
            //未指定命名空间时使用默认命名空间
            ns = nm.DefaultNamespace;
        }
        if (name.IndexOf(":") != -1)
        {
            ns = nm.LookupNamespace(name.Substring(0, name.IndexOf(":")));
        }
        return doc.CreateElement(name, ns);
    }

    private XmlAttribute CreateAttribute(XmlDocument doc, XmlNamespaceManager nm, string name)
    {
        // Prefixed attributes such as "w:val" take the prefix's namespace; "xml:space" resolves
        // because the xml prefix is predefined in XmlNamespaceManager. Unprefixed names such as
        // "Id", "cx" or "main" get no namespace.
        string ns = null;
        if (name.IndexOf(":") != -1)
        {
            ns = nm.LookupNamespace(name.Substring(0, name.IndexOf(":")));
        }
        return doc.CreateAttribute(name, ns);
    }

    private XmlNode AddXmlAttribute(XmlNode node, XmlNamespaceManager nm, Dictionary<string, string> dic)
    {
        foreach (string key in dic.Keys)
        {
            // XmlAttributeCollection.Append replaces an attribute of the same name that is already
            // on the node.
            node.Attributes.Append(CreateAttribute(node.OwnerDocument, nm, key)).Value = dic[key];
        }
        return node;
    }

    private Size GetImgSize(string path, ref int dpi)
    {
        // The returned size is in pixels; dpi receives the horizontal resolution truncated to int,
        // and the vertical resolution is not used.
        Image mg = Image.FromFile(path);
        dpi = (int)mg.HorizontalResolution;
        Size ret = mg.Size;
        mg.Dispose();
        return ret;
    }

    private double GetDocRealSize(int sz)//Docx里的宽度长度=实际宽度长度*1440
    {
        // The screen's horizontal DPI converts both widths and heights: 1440 twips at 96 DPI give
        // 96 pixels.
        using (Graphics g = Graphics.FromHwnd(IntPtr.Zero))
        {
            float dpiX = g.DpiX;
            float dpiY = g.DpiY;
            return ((double)sz / 1440) * dpiX;
        }
    }

    private long GetEmu(int imgWidth, int dpi) //1英寸=2.54厘米=914400EMUs
    {
        // 254 * 3600 equals 914400 EMU per inch, so 96 pixels at 96 DPI give 914400, one inch. A
        // dpi of 0 would divide by zero.
        return ((long)imgWidth * 254 * 3600) / dpi;
    }

    private XmlNode AddDrawing(XmlDocument doc)
    {
        // Builds a detached inline-picture skeleton with placeholder sizes, and with empty ids,
        // names and r:embed that SetXmlNodeInnerText fills afterwards. The a:, pic: and a14:
        // namespaces are registered on first use; wp:, w: and r: must already be declared on the
        // document root.
        XmlNamespaceManager nm = GetNamespaceManager(doc);
        XmlNode parentNode = CreateNode(doc, nm, "w:drawing");
        XmlNode xNode1 = AddXmlElement(parentNode, "wp:inline", null, new Dictionary<string, string>()
                { 
                    { "distT", "0"},
                    { "distB", "0"},
                    { "distL", "0"},
                    { "distR", "0"}
                }
            );
        AddXmlElement(xNode1, "wp:extent", null,
            new Dictionary<string, string>
                { 
                    { "cx", "360000"},
                    { "cy", "360000"}
                }
            );
        AddXmlElement(xNode1, "wp:docPr", null, new Dictionary<string, string>()
            {
                { "id", ""},
                { "name", ""}
            }
            );
        AddXmlElement(xNode1, "wp:cNvGraphicFramePr", null);
        XmlNode xNode3 = AddXmlElement(xNode1, "a:graphic", "http://schemas.openxmlformats.org/drawingml/2006/main");
        XmlNode xNode4 = AddXmlElement(xNode3, "a:graphicData", null, new Dictionary<string, string>() { { "uri", "http://schemas.openxmlformats.org/drawingml/2006/picture" } });
        XmlNode xNode5 = AddXmlElement(xNode4, "pic:pic", "http://schemas.openxmlformats.org/drawingml/2006/picture");
        XmlNode xNode6 = AddXmlElement(xNode5, "pic:nvPicPr", null);
        AddXmlElement(xNode6, "pic:cNvPr", null, new Dictionary<string, string>()
            {
                { "id", ""},
                { "name", ""}
            }
            );
        AddXmlElement(xNode6, "pic:cNvPicPr", null);
        XmlNode xNode8 = AddXmlElement(xNode5, "pic:blipFill", null, new Dictionary<string, string>() { { "rotWithShape", "1" } });
        XmlNode xNode9 = AddXmlElement(xNode8, "a:blip", null, new Dictionary<string, string>() { { "r:embed", "" }, { "cstate", "print" } });
        XmlNode xNode11 = AddXmlElement(xNode9, "a:extLst", null);
        XmlNode xNode12 = AddXmlElement(xNode11, "a:ext", null, new Dictionary<string, string>() { { "uri", "{28A0092B-C50C-407E-A947-70E740481C1C}" } });
        AddXmlElement(xNode12, "a14:useLocalDpi", "http://schemas.microsoft.com/office/drawing/2010/main", new Dictionary<string, string>() { { "val", "0" } });
        XmlNode xNode13 = AddXmlElement(xNode9, "a:stretch", null);
        AddXmlElement(xNode13, "a:fillRect", null);
        XmlNode xNode14 = AddXmlElement(xNode5, "pic:spPr", null);
        XmlNode xNode15 = AddXmlElement(xNode14, "a:xfrm", null);
        AddXmlElement(xNode15, "a:off", null, new Dictionary<string, string>() { { "x", "0" }, { "y", "0" } });
        AddXmlElement(xNode15, "a:ext", null, new Dictionary<string, string>() { { "cx", "360000" }, { "cy", "360000" } });
        XmlNode xNode17 = AddXmlElement(xNode14, "a:prstGeom", null, new Dictionary<string, string>() { { "prst", "rect" } });
        AddXmlElement(xNode17, "a:avLst", null);
        return parentNode;
    }


    /// <summary>
    /// 检查是否有以ES_开头的书签
    /// </summary>
    /// <returns></returns>
    public bool WordHasESBookmark()
    {
        // The name is upper-cased before the prefix test, so "es_" bookmarks count here, while the
        // XPath filters elsewhere match only upper-case "ES_".
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nb = GetNamespaceManager(doc);
        foreach (XmlNode node in doc.SelectNodes("//w:bookmarkStart", nb))
        {
            var markName = Pubfunc.getNodeAttr(node, "w:name", "");
            if (!String.IsNullOrEmpty(markName) && markName.ToUpper().StartsWith(NAME_PREFIX))
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// 清除循环生成的明细行和列，并保存到指定路径
    /// </summary>
    /// <param name="path"></param>
    public void ClearTmpDetailData(string path)
    {
        // XPath 1.0 has no ends-with, so substring over the last string-length(suffix) characters
        // stands in for it. A row marker's end mark locates the first generated row; rows are
        // deleted downward until a row that still holds an ES_ bookmark, the template, is reached
        // and kept. For rows [marker copy, copy, template], both copies go. Column markers delete
        // cells to the right the same way. The result is saved to path.
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nb = GetNamespaceManager(doc);
        foreach (XmlNode node in doc.SelectNodes("//w:bookmarkStart[substring(@w:name, string-length(@w:name) - string-length('" + ROWS_RNG_END + "') + 1) = '" + ROWS_RNG_END + "']", nb))
        {
            XmlNode startMark = node;
            XmlNode endMark = doc.SelectSingleNode("//w:bookmarkEnd[@w:id='" + startMark.Attributes["w:id"].Value + "']", nb);
            if (startMark.Attributes["w:name"].Value.EndsWith(ROW_RNG_END))
            {
                //移除行节点
                XmlNode trNode = GetTrNode(endMark, "w:tr");
                startMark.ParentNode.RemoveChild(startMark);
                endMark.ParentNode.RemoveChild(endMark);
                while (trNode != null && trNode.Name == "w:tr")
                {
                    if (trNode.SelectNodes("./w:tc/w:p/w:bookmarkStart[starts-with(@w:name,'" + NAME_PREFIX + "')]", nb).Count > 0)
                    {
                        break;
                    }
                    trNode = trNode.NextSibling;
                    if (trNode != null)
                    {
                        trNode.PreviousSibling.ParentNode.RemoveChild(trNode.PreviousSibling);
                    }
                }
            }
            else if (startMark.Attributes["w:name"].Value.EndsWith(COL_RNG_END))
            {
                //移除列节点
                XmlNode tcNode = GetTrNode(endMark, "w:tc");
                startMark.ParentNode.RemoveChild(startMark);
                endMark.ParentNode.RemoveChild(endMark);
                while (tcNode != null && tcNode.Name == "w:tc")
                {
                    if (tcNode.SelectNodes("./w:p/w:bookmarkStart[starts-with(@w:name,'" + NAME_PREFIX + "')]", nb).Count > 0)
                    {
                        break;
                    }
                    tcNode = tcNode.NextSibling;
                    if (tcNode != null)
                    {
                        tcNode.PreviousSibling.ParentNode.RemoveChild(tcNode.PreviousSibling);
                    }
                }
            }
        }
        Save(path);
    }


    public void CheckBookMark(string path)
    {
        // Moves start marks next to their end marks, since the fill methods look for the end among
        // the start's siblings. A start whose end lies in another paragraph gets a shallow copy,
        // with its attributes, before the first run of the end's paragraph, and the first start is
        // removed. Starts with no end anywhere stay. Saving happens only if such a start was
        // found.
        XmlDocument doc = MainXmlDocument;
        XmlNamespaceManager nb = GetNamespaceManager(doc);
        List<XmlNode> removeStartMarkNodes = new List<XmlNode>();
        foreach (XmlNode node in doc.SelectNodes("//w:bookmarkStart[starts-with(@w:name,'" + NAME_PREFIX + "')]", nb))
        {
            //定义变量
            XmlNode startMark = node;
            XmlNode endMark = startMark.ParentNode.SelectSingleNode("./w:bookmarkEnd[@w:id='" + startMark.Attributes["w:id"].Value + "']", nb);
            if (endMark == null)
            {
                removeStartMarkNodes.Add(startMark);
            }
        }
        if (removeStartMarkNodes.Count > 0)
        {
            foreach (var item in removeStartMarkNodes)
            {
                XmlNode endNode = doc.SelectSingleNode("//w:bookmarkEnd[@w:id='" + item.Attributes["w:id"].Value + "']", nb);
                if (endNode != null)
                {
                    XmlNode parentNode = endNode.ParentNode.SelectSingleNode("./w:r", nb);
                    // If the end's paragraph has no run, the start is removed without a copy.
                    if (parentNode != null)
                    {
                        endNode.ParentNode.InsertBefore(item.CloneNode(false), parentNode);
                    }
                    item.ParentNode.RemoveChild(item);
                }
            }
            Save(path);
        }

    }

    /// <summary>
    /// StartNode and EndNode are w:t elements. StartIndex is the offset of the tag's first
    /// character in StartNode's text, EndIndex the exclusive offset after its last character in
    /// EndNode, and Name the text between the markers.
    /// </summary>
    class WordNLocation
    {
        public XmlNode StartNode { set; get; }
        public XmlNode EndNode { set; get; }
        public int StartIndex { set; get; }
        public int EndIndex { set; get; }
        public string Name { set; get; }
    }

    /// <summary>
    /// Wraps a stream for SharpZipLib's IStaticDataSource. The zip calls GetSource during
    /// CommitUpdate, so the stream must stay open and correctly positioned until then.
    /// </summary>
    class NewMethod : IStaticDataSource
    {
        private Stream mStream;

        public NewMethod(Stream stream)
        {
            this.mStream = stream;
        }

        #region IStaticDataSource 成员

        public Stream GetSource()
        {
            return this.mStream;
        }
        #endregion
    }
}
