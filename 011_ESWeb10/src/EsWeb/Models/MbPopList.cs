/*
 * Flattens a DataListToMb result into a dictionary of short keys for a pop-up list. The dictionary
 * holds paging counts and the list name, one entry per row, the field ids and the fill settings.
 * When the source carries tree nodes, it also holds a tree built by MbTree. The fillInfo entries
 * drive each row entry: its index goes under "v", the raw values under "a", a map of target field
 * to value under "d", and the from/to field pairs under "ft".
 */
using ESWeb10;
using System;
using System.Collections;
using System.Collections.Generic;

namespace EsWeb.Models
{
    public class MbPopList
    {
        private BOTable m_oDt = new BOTable();
        private int m_iTotalCount;
        private int m_iPageCount;
        private int m_iPageNo;
        private int m_iPageSize = 20;

        public MbTree tree;

        public int Mia { get; set; }
        /// <summary>
        /// The same fillInfo layout is applied to every row. Each Hashtable must hold boxed ints
        /// under "toFId", "fmIdx" and "fromFId", or the casts throw and the whole call drops into
        /// the catch.
        /// </summary>
        public Dictionary<String, object> GetListData( DataListToMb data )
        {
            Dictionary<String, object> kv = new Dictionary<string, object>();
            try
            {
                
                kv.Add("pn", data.totalPage);
                kv.Add("p", data.page);
                kv.Add("n", data.rowCount);
                kv.Add("name", data.name);

                ArrayList li = new ArrayList();
                foreach (DataListToMb.DataItemOfList row in data.items)
                {
                    Dictionary<String, object> item = new Dictionary<String, object>();
                    item.Add("v", row.index );
                    Dictionary<string, object> colData = new Dictionary<string, object>();
                    List<object> mergeFids = new List<Object>();
                    foreach( Hashtable fillInfo in data.fillInfo )
                    {
                        int fid = (int)fillInfo["toFId"];
                        int index = (int)fillInfo["fmIdx"];
                        // The column key is the target field id, with ":" and the "s" value
                        // appended when "s" is present, so toFId 12 with s "x" becomes "12:x". Two
                        // fillInfo entries that produce the same key make colData.Add throw.
                        string key = fid.ToString();
                        if( fillInfo.ContainsKey("s"))
                            key = key + ":" + fillInfo["s"];
                        // fmIdx indexes the row's value array, and an index outside that array
                        // ends the call in the catch.
                        colData.Add( key, row.v[index].ToString() );
                        mergeFids.Add( new { fromFId = (int)fillInfo["fromFId"], toFId = (int)fillInfo["toFId"] } );
                    }
                    item.Add("d", colData );
                    item.Add("a", row.v );
                    item.Add("ft", mergeFids );
                    li.Add( item );
                }
                kv.Add("list", li );
                kv.Add("fids", data.fIds );

                kv.Add("limitNum", data.limitNum);
                kv.Add("mergeFill", data.mergeFill);
                kv.Add("separatorChar", data.separatorChar);


                // The tree is attached only when there are nodes; otherwise the "treeNodes" key is
                // absent rather than empty.
                if ( data.treeNodes.nodes.Count > 0 )
                {
                    MbTree tree = new MbTree();
                    kv.Add( "treeNodes", tree.GetTreeData( data.treeNodes ) );
                }
            }
            catch( Exception ex )
            {
                // Keys added before the failure stay in the result, so a caller can see partial
                // data next to "err" = -1 and "msg".
                kv["err"] = -1;
                kv.Add("msg", ex.Message );
            }
            
            return kv;
        }

    }
}
