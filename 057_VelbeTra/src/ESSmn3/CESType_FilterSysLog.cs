/*
 * Holds a start date, an end date and a description text. Nothing here checks that StartDate comes
 * before EndDate.
 */
using System;
using System.Data.Common;
using ESBasic;

namespace ESSmn3
{
    /// <summary>
    /// 系统日志
    /// </summary>
    public class CESType_FilterSysLog
    {
        public DateTime StartDate;
        public DateTime EndDate;

        private string desc;

        public string Desc
        {
            get { return desc; }
            set { desc = value; }
        }
    }


    
}
