using System;
using System.Collections.Generic;
using BriroDor.ValueObject;

namespace BriroDor.Models
{
    /// <summary>
    /// The fields of the ES tables registered for WeChat, read from ES's own field view.
    /// </summary>
    public class EsWxDataFieldManager : Public.EsBOManager<EsWxDataField>
    {
        public EsWxDataFieldManager(String db)
            : base(db, false)
        {
            this.TableName = "ES_DataField";
            this.ViewName = "ES_v_DataField";
        }

        /// <summary>
        /// The real (not virtual) fields of one table, in their order.
        /// </summary>
        public IEnumerable<EsWxDataField> GetAll(int dtId)
        {
            return this.GetAll("DtId=@dtId and IsVirtual=0", new { dtId }, "FldNo");
        }
    }
}
