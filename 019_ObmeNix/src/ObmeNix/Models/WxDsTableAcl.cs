/*
 * A data holder pairing a user id and name with a Checked flag and three Int16 values, Qry,
 * ReWrite and Map. WxDsTableAcls is a plain List of these entries.
 */
using System;
using System.Collections.Generic;

namespace ObmeNix.Models
{
    public class WxDsTableAcl
    {
        public int UserId
        {
            get;
            set;
        }
        public string UserName
        {
            get;
            set;
        }
        public Boolean Checked 
        {
            get;
            set;
        }
        public Int16 Qry
        {
            get;
            set;
        }
        public Int16 ReWrite
        {
            get;
            set;
        }
        public Int16 Map
        {
            get;
            set;
        }
    }

    public class WxDsTableAcls : List<WxDsTableAcl>
    { 
    
    }
}
