/*
 * Helpers over the Newtonsoft.Json token model. They list the path of every leaf, read one value
 * or a column of values by path, overwrite leaf values with typed values, build leaf values from
 * loosely typed input, and build a skeleton document back from a list of paths. The index "[0]"
 * acts as a marker for "a row of an array": JsonValueTraverse can keep only first-row paths,
 * CreateJsonByPath turns each "[0]" back into an array, and JsonSelectToken_n_String splits a path
 * at "[0]" so it can visit every row instead of only the first. The read helpers return "" rather
 * than null for missing, null or non-leaf targets.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CoreLib_ExtraBAL
{
    public static class ESJsonHelper
    {
        /// <summary>
        /// json 标签查询工具类
        ///参考：  https://www.newtonsoft.com/json/help/html/QueryJsonSelectTokenJsonPath.htm
        /// </summary>
        /// <param name="json"></param>
        /// <param name="jsonPath">保存路径集合，用来保存所有的json路径</param>
        /// <param name="arrGetFirst">是否只读取每个数组的第一项 (true:[0]/[n+1]等只取0;[0][0]/[0][n+1]取[0]</param>
        public static void JsonValueTraverse(string json, ref List<string> jsonPath, bool arrGetFirst = false)
        {
            // Invalid JSON throws from Parse. The list is only appended to, so repeated calls with
            // the same list accumulate paths.
            JToken jt = JToken.Parse(json);
            JsonValueTraverse(jt, ref jsonPath, arrGetFirst);
        }

        /// <summary>
        /// json 标签查询工具类
        ///参考：  https://www.newtonsoft.com/json/help/html/QueryJsonSelectTokenJsonPath.htm
        /// </summary>
        /// <param name="jt"></param>
        /// <param name="jsonPath">保存路径集合，用来保存所有的json路径</param>
        /// <param name="arrGetFirst">是否只读取每个数组的第一项 (true:[0]/[n+1]等只取0;[0][0]/[0][n+1]取[0]</param>
        public static void JsonValueTraverse(JToken jt, ref List<string> jsonPath, bool arrGetFirst = false)
        {
            // With arrGetFirst, any array element other than the first is skipped together with
            // its whole subtree. For example, {"a":[1,2]} yields only "a[0]".
            if (jt.Parent != null && jt.Parent.Type == JTokenType.Array)
            {
                if (arrGetFirst && jt != jt.Parent.First)
                {
                    //只获取数组的第0项
                    return;
                }
            }

            // Only JValue leaves are recorded: strings, numbers, booleans and null. Empty objects
            // and arrays have no values but are containers, so they add nothing. A path already in
            // the list is not added twice.
            if (!jt.HasValues && jt.GetType() == typeof(JValue))
            {
                //叶子节点
                //找到标签
                if (!jsonPath.Contains(jt.Path))
                {
                    jsonPath.Add(jt.Path);
                }
            }

            var jRes = jt.Children();
            foreach (var o in jRes)
            {
                // Once a child's path contains "[0][", the first-only filter is switched off for
                // that child and its subtree. For example, {"m":[[1,2],[3]]} with arrGetFirst
                // skips "m[1]" but records both "m[0][0]" and "m[0][1]".
                JsonValueTraverse(o, ref jsonPath, arrGetFirst && !o.Path.Contains("[0]["));
            }
        }

        /// <summary>
        /// 取值（读取一个标签）-返回string
        /// </summary>
        /// <param name="json"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string JsonSelectToken_1_String(string json, string path)
        {
            var jRoot = JToken.Parse(json);
            // With errorWhenNoMatch false, an unmatched path returns null instead of throwing.
            var jt = jRoot.SelectToken(path, false);

            if (jt == null)
            {
                return "";
            }
            // Objects and arrays with content have no single value, so they read as "".
            if (jt.HasValues)
            {
                //非叶子节点没有value
                return "";
            }
            // A JSON null leaf has a null Value and reads as "". Numbers and booleans are returned
            // through ToString.
            var v = jt.Value<object>();
            if (v == null)
            {
                return "";
            }
            return v.ToString();
        }

        /// <summary>
        /// 取值（读取一个标签）
        /// </summary>
        /// <param name="json"></param>
        /// <param name="path">例如:data[0].mId</param>
        /// <returns></returns>
        public static string ReadString(string json, string path)
        {
            // Empty or null JSON returns "", and any exception from parsing or path selection is
            // also turned into "".
            if (string.IsNullOrEmpty(json))
            {
                return "";
            }
            try
            {
                return JsonSelectToken_1_String(json, path);
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// 取值（读取多个标签）
        /// </summary>
        /// <param name="json"></param>
        /// <param name="path">例如:data[0].[0].rp.m.mId</param>
        /// <param name="parentR">每次读取到的标签的父节点的行号</param>
        /// <returns></returns>
        public static List<object> JsonSelectToken_n_String(string json, string path, ref List<int> parentR)
        {
            List<object> res = new List<object>();

            var jRoot = JToken.Parse(json);

            //获取一个子集(去掉一个父级的数组标志的路径)
            //例如:data[0].[0].rp.m.mId=>data[0].[0]
            //先读取这个子集父级标签
            string s1 = "";
            // pl receives one entry for each segment that carries "[0]". Each entry is s1 as built
            // by f_appItemToList from the row-free segment names since the previous such segment,
            // after which s1 is reset.
            List<string> pl = new List<string>();
            var sl = path.Split('.');
            for (int i = 0; i < sl.Length; i++)
            {
                // Strips row markers from the segment: "[0][n]" pairs first, then any remaining
                // "[0]".
                string tmpS = System.Text.RegularExpressions.Regex.Replace(sl[i], @"\[0\]\[\d+\]", "").Replace("[0]", "");//行标签去掉
                Pubfunc.f_appItemToList(tmpS, ref s1, ".");
                if (sl[i].Contains("[0]"))
                {
                    //这就是父级标签
                    //rp.m.mId子集而来
                    pl.Add(s1);
                    s1 = "";
                }
            }

            //再用后面独有子级标签读取
            //data[0].[0].[0].x
            //data[0].[0].rp.m.mId取[*]/data[0] + [0]+[ ]2个方法
            string[] s1_arr = path.Split(new string[] { "[0]" }, StringSplitOptions.None);
            // The tag is the text after the last "[0]" without its first character, the dot. For
            // example, "data[0].[0].rp.m.mId" splits into "data", "." and ".rp.m.mId", giving
            // "rp.m.mId". A path ending in "[0]" gives "".
            string tmp_last = string.IsNullOrEmpty(s1_arr[s1_arr.Length - 1]) ? "" : s1_arr[s1_arr.Length - 1].Substring(1);
            // With a "[0][" pair, the tag starts at the second bracket of the last pair. For
            // example, "data[0].[0].[0].selectedDatas[0][tName]" gives "[tName]".
            if (path.Contains("[0]["))
            {
                //"data[0].[0].[0].selectedDatas[0][tName]");
                //"data[0].[0].rp.m.mId"
                tmp_last = path.Substring(path.LastIndexOf("[0][") + 3);
            }

            //隔离层索引
            int tmpPindex = 0;

            // The root is the text before the first "[0]". It must select an array, or
            // f_getJsonValue returns without adding anything.
            var iRoot = jRoot.SelectToken(s1_arr[0], false);//data

            // Values and row numbers are appended to res and parentR in document order.
            f_getJsonValue(iRoot, pl, tmpPindex, tmp_last, ref res, ref parentR);//[0].rp.m.mId

            return res;
        }

        //获取json值
        private static void f_getJsonValue(JToken jsonItem, List<string> pl, int pIndex, string tag, ref List<object> res, ref List<int> parentR)
        {
            // Only arrays are descended. A path that matched nothing, or matched a non-array, ends
            // that branch without adding values.
            if (jsonItem == null || jsonItem.Type != JTokenType.Array)
            {
                //data[0] 是一个JArray 非叶子节点，
                return;
            }

            // At the last pl entry, the rows of this array are read with the tag instead of
            // descending further.
            if (pIndex == pl.Count - 1)
            {
                //最后一次了
                //data[0].[0]是一个JArray非叶子节点,
                f_getJsonValue(jsonItem, tag, ref res, ref parentR);//.selectedDatas[0][tName
                return;
            }

            //一层层循环获取(第1层)
            var firstNode = jsonItem.First;//data[0] 是一个JArray
            // An empty array contributes nothing.
            if (firstNode == null)
            {
                return;
            }

            //往下面一层
            pIndex++;
            var afterJ = "";//data[0].[0]; 是JObject
            // Every element, not just the first, is mapped through the next pl entry and recursed
            // into, so the values from all rows are collected in order.
            for (; firstNode != null; firstNode = firstNode.Next)
            {
                afterJ = pl[pIndex];//data[0].[0]
                var tmp = firstNode.SelectToken(afterJ, false);

                f_getJsonValue(tmp, pl, pIndex, tag, ref res, ref parentR);//.selreq;
            }

        }

        private static void f_getJsonValue(JToken jsonItem, string tag, ref List<object> res, ref List<int> parentR)
        {
            if (jsonItem == null)
            {
                return;
            }

            // One value is added to res for each element of the array. An element that is a
            // container is queried with tag; a primitive element is used as it is. A missing match
            // or a null gives "", so res stays aligned with the rows.
            var sNode = jsonItem.First;//jsonItem是JArray [0]，secondNode 是[0]里面的每一行，[0].selectedDatas应该是叶子节点了，
            JToken tmpJItem;
            string v = "";
            int i = 0;
            int r = 1;
            while (sNode != null)
            {
                if (sNode.HasValues)
                {
                    tmpJItem = sNode.SelectToken(tag);//.selectedDatas[0][tName
                }
                else
                {
                    //叶子节点 
                    //httpres[0].To=>20
                    tmpJItem = sNode;
                }


                var tmpV = tmpJItem == null ? null : tmpJItem.Value<object>();
                if (tmpV == null)
                {
                    v = "";
                }
                else
                {
                    v = tmpV.ToString();
                }

                res.Add(v);


                if (parentR != null)
                {
                    //记录父级行
                    //记录root父级标签当前行号(基于本标签的父级是数组情况)
                    if (i == 0)
                    {
                        //data[0].selectedDatas[*].selectedTabName
                        //#寻找往上第一个数组节点
                        //httpres
                        while (jsonItem.Parent != null)
                        {
                            if (jsonItem.Parent.Type == JTokenType.Array)
                            {
                                //jsonItem父级是数组
                                while (jsonItem.Previous != null)
                                {
                                    //记录当前同级的个数
                                    r++;//第1个数组，只记录第1个元素是第几个
                                    jsonItem = jsonItem.Previous;
                                }
                                break;
                            }
                            jsonItem = jsonItem.Parent;
                        }
                    }

                    //r是第几个数组里面项
                    parentR.Add(r);
                }





                sNode = sNode.Next;


                i++;
            }

        }

        /// <summary>
        /// 重新设置json某标签的值（int）
        /// </summary>
        /// <param name="jt">final</param>
        /// <param name="path"></param>
        /// <param name="v"></param>
        /// <param name="errorWhenNoMatch"></param>
        public static void SetV_1_int(JToken jt, string path, int v, bool errorWhenNoMatch = true)
        {
            // When errorWhenNoMatch is true, a path that matches nothing throws instead of
            // returning null.
            JToken jtt = jt.SelectToken(path, errorWhenNoMatch);
            // Container targets are left unchanged. Only leaves are replaced. If errorWhenNoMatch
            // is false and nothing matches, nothing is changed.
            if (jtt == null || jtt.HasValues)
            {
                return;
            }
            // Replace swaps the token inside its parent for a new integer value.
            jtt.Replace(v);
        }

        /// <summary>
        /// 重新设置json某标签的全（long）
        /// </summary>
        /// <param name="jt">final.jt.SelectToken</param>
        /// <param name="path"></param>
        /// <param name="v"></param>
        public static void SetV_1_long(JToken jt, string path, long v, bool errorWhenNoMatch = true)
        {
            JToken jtt = jt.SelectToken(path, errorWhenNoMatch);
            if (jtt == null || jtt.HasValues)
            {
                return;
            }
            jtt.Replace(v);
        }

        /// <summary>
        /// 重新设置json某标签的全（decimal）
        /// </summary>
        /// <param name="jt">final.jt.SelectToken</param>
        /// <param name="path"></param>
        /// <param name="v"></param>
        public static void SetV_1_decimal(JToken jt, string path, decimal v, bool errorWhenNoMatch = true)
        {
            JToken jtt = jt.SelectToken(path, errorWhenNoMatch);
            if (jtt == null || jtt.HasValues)
            {
                return;
            }
            jtt.Replace(v);
        }

        /// <summary>
        /// 重新设置json某标签的全（string）
        /// </summary>
        /// <param name="jt">final.jt.SelectToken</param>
        /// <param name="path"></param>
        /// <param name="v"></param>
        public static void SetV_1_string(JToken jt, string path, string v, bool errorWhenNoMatch = true)
        {
            JToken jtt = jt.SelectToken(path, errorWhenNoMatch);
            if (jtt == null || jtt.HasValues)
            {
                return;
            }
            // A null string is stored as "" rather than as JSON null.
            jtt.Replace((v ?? "").ToString());
        }

        /// <summary>
        /// 重新设置json某标签的全（bool）
        /// </summary>
        /// <param name="jt">final.jt.SelectToken</param>
        /// <param name="path"></param>
        /// <param name="v"></param>
        public static void SetV_1_bool(JToken jt, string path, object v, bool errorWhenNoMatch = true)
        {
            JToken jtt = jt.SelectToken(path, errorWhenNoMatch);
            if (jtt == null || jtt.HasValues)
            {
                return;
            }
            bool b = false;
            if (v != null)
            {
                // bool.TryParse ignores case, so "true" and "TRUE" give true. Text it cannot
                // parse, such as "1" or "yes", and a null value leave b false.
                bool.TryParse(v.ToString(), out b);
            }
            jtt.Replace(b);
        }

        /// <summary>
        /// 新建json叶子(根据数据类型)
        /// </summary>
        /// <param name="dataType"></param>
        /// <param name="v"></param>
        /// <returns></returns>
        public static JValue NewJValue(Type dataType, object v)
        {
            // Types are matched exactly. Any other type, such as long or DateTime, falls through
            // to a string leaf; for example, a long 5 becomes "5".
            if (dataType == typeof(int))
            {
                return NewJValue_int(v);
            }
            else if (dataType == typeof(decimal))
            {
                return NewJValue_decimal(v);
            }
            else if (dataType == typeof(bool))
            {
                return NewJValue_bool(v);
            }
            else
            {
                return NewJValue_string(v);
            }
        }

        /// <summary>
        /// 新建json叶子
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static JValue NewJValue_int(object v)
        {
            if (v == null)
            {
                return new JValue(0);
            }
            // The value is parsed as long, so "3000000000" is accepted, while text such as "1.5"
            // throws FormatException. Null gives 0.
            return new JValue(long.Parse(v.ToString()));
        }

        /// <summary>
        /// 新建json叶子
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static JValue NewJValue_decimal(object v)
        {

            if (v == null)
            {
                return new JValue(0);
            }
            // decimal.Parse uses the current culture's decimal separator. Null gives the integer
            // 0.
            return new JValue(decimal.Parse(v.ToString()));
        }

        /// <summary>
        /// 新建json叶子
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static JValue NewJValue_string(object v)
        {
            if (v == null)
            {
                return new JValue("");
            }
            return new JValue(v.ToString());
        }

        /// <summary>
        /// 新建json叶子
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static JValue NewJValue_bool(object v)
        {
            if (v == null)
            {
                return new JValue(false);
            }
            bool b = false;
            // Same parsing as SetV_1_bool: unparsable text gives false.
            bool.TryParse(v.ToString(), out b);
            return new JValue(b);
        }

        public static string CreateJsonByPath(List<string> paths)
        {
            // Array merging by index lets fragments that share a prefix combine. For example,
            // "a[0].c" and "a[0].d" produce {"a":[{"c":"","d":""}]}.
            JsonMergeSettings jsonmergesettings = new JsonMergeSettings();

            // 合并数组：
            jsonmergesettings.MergeArrayHandling = MergeArrayHandling.Merge;

            JContainer totalObject = new JObject();
            // The root becomes an array when the first path starts with "[", as in "[0].x".
            // Otherwise it is an object.
            if (paths.Count > 0 && paths[0].StartsWith("["))
            {
                totalObject = new JArray();
            }
            foreach (string s in paths)
            {
                JToken jt = null;
                JToken jtv = null;
                string[] sarr = s.Split('.');
                // Each path is built from its last segment back to its first, wrapping the
                // fragment built so far. For example, "a.b" becomes {"b":""} and then
                // {"a":{"b":""}}.
                for (int i = sarr.Length - 1; i >= 0; i--)
                {
                    string tmp = sarr[i];
                    // A plain segment becomes a one-property object whose value is the inner
                    // fragment, or "" when the segment is the leaf.
                    if (!tmp.Contains("[0]"))
                    {
                        //非行
                        jt = new JObject();
                        ((JObject)jt).Add(tmp, jtv == null ? "" : jtv);
                    }
                    else
                    {
                        if (tmp.StartsWith("[0]"))
                        {
                            // A segment such as "[0][1]" adds an array holding one empty string.
                            // If the fragment built so far is already an array, that array is
                            // appended to it; otherwise a new outer array is started.
                            if (tmp.StartsWith("[0]["))
                            {
                                //前面可以是[0][0] [0][*]     
                                if (!(jt is JArray))
                                {
                                    jt = new JArray();
                                }

                                ((JArray)jt).Add(new JArray(""));
                            }
                            else
                            {
                                //前面可以是:[0]  [0][0]  
                                jt = jtv == null ? new JArray() : new JArray(jtv);
                            }

                        }
                        else
                        {
                            // A segment such as "name[0]" becomes {"name":[inner]}; as a leaf it
                            // gives {"name":[""]}.
                            jt = new JObject();
                            ((JObject)jt).Add(tmp.Replace("[0]", ""), new JArray(jtv == null ? "" : jtv));
                        }

                    }

                    jtv = jt;
                }
                totalObject.Merge(jtv, jsonmergesettings);
            }

            string sval = JsonConvert.SerializeObject(totalObject, Formatting.Indented);
            return sval;
        }
    }
}
