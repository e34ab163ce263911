/*
 * Defines one standard form-control entry: the table feeding the control, its value field, an
 * optional sort field and direction, the control type and options per row. RuleRelation_ turns
 * these settings into a distinct simple query, keeps the expression and rule relation that query
 * produces, and then applies any table or field renames to the stored names. ToXmlElement and
 * ToExportDesc write the settings as an "std" element. The data set, value set and relation
 * objects are created with the instance and exposed only through getters.
 */
using System;
using System.Xml;

namespace ES
{
    /// <summary>
    /// 标准库的表单控件档案
    /// </summary>
    public class ESStdFormControl : StdBase
    {
        /// <summary>
        /// 数据项名
        /// </summary>
        public string VFldName = "";
        /// <summary>
        /// 排序区分字段名
        /// </summary>
        public string OrderFldName = "";
        /// <summary>
        /// 检索的字段号,为了兼容以前的
        /// </summary>
        public int VFldId;
        /// <summary>
        /// 排序区分字段号, 为了兼容以前的
        /// </summary>
        public int OrderFldId;
        /// <summary>
        /// 排序方式
        /// </summary>
        public CESEnum_OrdType OrderType;
        /// <summary>
        /// 控件类型
        /// </summary>
        public CESEnum_StdFormControlType ControlType;
        /// <summary>
        /// 每行最多显示多少个选项
        /// </summary>
        public int MaxOfRow = 3;
        /// <summary>
        /// 在返回多个值时用它来分割。
        /// </summary>
        public string SplitChar = ",";
        /// <summary>
        /// Backing field for ExpSpec, which RuleRelation_ sets after a query expression is
        /// generated successfully.
        /// </summary>
        private string expSpec;
        /// <summary>
        /// 生成的表达式, 生成表达式过程并没真查询
        /// </summary>
        public string ExpSpec
        {
            get { return expSpec; }
            set { expSpec = value; }
        }
        /// <summary>
        /// 数据集
        /// </summary>
        public CESType_StdDt Ds
        {
            // Returns the instance created in the field initializer, so DtName and every Ds access
            // in this class share one data-set object.
            get { return stdDt; }
        }
        /// <summary>
        /// 值集, 多值集合
        /// </summary>
        public ESStdValSet ValSet
        {
            get { return valSet; }
        }

        internal ESType_RuleRelation Relation
        {
            get { return ruleRelation; }
        }


        /// <summary>
        /// Marks the entry as stored and records the current Id and Name as the stored values Id_0
        /// and Name_0.
        /// </summary>
        internal override void RefreshByDB_()
        {
            ExistsInDB = true;
            Id_0 = Id;
            Name_0 = Name;
        }
        /// <summary>
        /// 数据集
        /// </summary>
        public string DtName
        {
            // Delegates to Ds, so setting it changes the table that RuleRelation_ queries and
            // ToXmlElement writes.
            get { return Ds.DtName; }
            set { Ds.DtName = value; }
        }

        private CESType_StdDt stdDt = new CESType_StdDt();
        private ESStdValSet valSet = new ESStdValSet();

        /// <summary>
        /// Applies renames to this entry: dataDic goes to Ds.RenameDt, and each comma-separated
        /// entry of chgdList is parsed by RulePubFunc.ParseChangdFldName into old table, old field
        /// and new field. It does nothing when both strings are empty.
        /// </summary>
        private void UpdateChangedFields(string dataDic, string chgdList)
        {
            if (string.IsNullOrEmpty(dataDic) && string.IsNullOrEmpty(chgdList))
            {
                return;
            }
            if (!string.IsNullOrEmpty(dataDic))
            {
                Ds.RenameDt(dataDic, chgdList);
            }
            if (!string.IsNullOrEmpty(chgdList))
            {
                bool bFld = false;
                bool bOrdFld;
                string sOldFld = "";
                string sOldDt = "";
                string sNewFld = "";
                // With no sort field, bOrdFld starts true, so the loop may stop as soon as the
                // value field has been renamed.
                if (string.IsNullOrEmpty(OrderFldName))
                {
                    bOrdFld = true;
                }
                else
                {
                    bOrdFld = false;
                }

                // The stop check at the top of each pass fires once both names are renamed. For
                // example, if VFldName and OrderFldName are both "Code", the first matching entry
                // sets both flags and the next pass breaks.
                foreach (string s in chgdList.Split(','))
                {
                    if (bFld == true)
                    {
                        if (bOrdFld)
                        {
                            break;
                        }
                    }

                    RulePubFunc.ParseChangdFldName(s, ref sOldDt, ref sOldFld, ref sNewFld);
                    // This runs after Ds.RenameDt, so each entry is checked against the table name as
                    // it stands after that call. Entries for other tables are skipped.
                    if (sOldDt != Ds.DtName)
                    {
                        continue;
                    }
                    if (VFldName == sOldFld)
                    {
                        VFldName = sNewFld;
                        bFld = true;
                    }

                    // Checked separately from the value field, so one entry renames both when they
                    // name the same field.
                    if (OrderFldName == sOldFld)
                    {
                        OrderFldName = sNewFld;
                        bOrdFld = true;
                    }
                }
            }
        }

        /// <summary>
        /// Builds a simple rule query named after this entry from Ds's table, filter and UseIsNull
        /// setting. IsDistinct is true, so each value is returned once.
        /// </summary>
        internal void RuleRelation_(CESTypeConnState connState, string dataDic = "",
                                        string chgdFld = "")
        {
            cRuleQry RuleQry = new cRuleQry();
            RuleQry.RuleName = Name;
            RuleQry.RuleType = Enum_RuleType.eRuleQrySimple;
            RuleQry.Dts = Ds.DtName;
            RuleQry.FilterCond = Ds.DtFilter;
            RuleQry.IsDistinct = true;
            RuleQry.UseIsNull = Ds.UseIsNull;

            // The sort direction goes on the value column only when the value field is also the
            // sort field. With VFldName "Name" and OrderFldName "Seq", column 0 is unsorted and
            // column 1 sorts by Seq using OrderType.
            CESEnum_OrdType ordequfld = CESEnum_OrdType.eOrderByNone;
            if (VFldName == OrderFldName)
            {
                ordequfld = OrderType;
            }

            RuleQry.FillManner.Add(0,
                VFldName, Ds.DtName + "." + VFldName, Enum_RuleFillOp.esFillOpSetVal,
                ordequfld, 1, false, CESEnum_BaseType.esBaseTypeString);

            if (!string.IsNullOrEmpty(OrderFldName) && OrderFldName != VFldName)
            {
                RuleQry.FillManner.Add(1,
                    OrderFldName, Ds.DtName + "." + OrderFldName, Enum_RuleFillOp.esFillOpSetVal,
                    OrderType, 1, false, CESEnum_BaseType.esBaseTypeString);
            }
            // An empty result means failure. The throw happens before ruleRelation and ExpSpec are
            // assigned, so their earlier values remain.
            string sExpSpec = RuleQry.GetSpec_(connState, dataDic, chgdFld, false);
            if (string.IsNullOrEmpty(sExpSpec))
            {
                throw new ESProgException(RuleQry.ErrDescription);
            }
            ruleRelation = RuleQry.Rela;
            ExpSpec = sExpSpec;
            // Runs after the spec is built, so the query uses the names as they were before this
            // call.
            UpdateChangedFields(dataDic, chgdFld);
        }

        private ESType_RuleRelation ruleRelation = new ESType_RuleRelation();
        /// <summary>
        /// Writes enums as integers and booleans as "1" or "0".
        /// </summary>
        internal XmlElement ToXmlElement(XmlDocument xmlDoc)
        {
            XmlElement xmlObj = xmlDoc.CreateElement("std");

            xmlObj.SetAttribute("StdType", ((int)CESEnum_StdType.stdFormControl).ToString());
            xmlObj.SetAttribute("Name", Name);
            xmlObj.SetAttribute("otherCanDesign", (OtherCanDesign ? 1 : 0).ToString());
            xmlObj.SetAttribute("DTName", Ds.DtName);
            xmlObj.SetAttribute("dsType", Ds.DsType.ToString());
            xmlObj.SetAttribute("dtFilter", Ds.DtFilter);
            xmlObj.SetAttribute("vfldName", VFldName);
            xmlObj.SetAttribute("useIsNull", (Ds.UseIsNull) ? "1" : "0");
            xmlObj.SetAttribute("classFullName", ClassFullName);
            xmlObj.SetAttribute("ControlType", ((int)ControlType).ToString());
            xmlObj.SetAttribute("MaxOfRow", MaxOfRow.ToString() );
            xmlObj.SetAttribute("SplitChar", SplitChar );

            // The fixed value set is written only when DsType is 0.
            if (Ds.DsType == 0)
            {
                xmlObj.AppendChild(ValSet.toXml(xmlDoc));
            }

            return xmlObj;
        }

        /// <summary>
        /// Builds the element in a new XmlDocument without appending it and returns its markup as a
        /// string.
        /// </summary>
        internal string ToExportDesc()
        {
            XmlDocument xmldoc = new XmlDocument();
            XmlElement xmlobj = ToXmlElement(xmldoc);
            return xmlobj.OuterXml;
        }
    }
}
