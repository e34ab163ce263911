/*
 * Describes one database procedure or function by name, kind and recordset columns, and classifies
 * it. The SetTypeSub overloads and the PostgreSQL and Kingbase variants each translate the type
 * codes of one catalog source into Enum_SqlObjectType, and they throw ESCustomedException for a
 * code they do not handle. The IsFunctionTable, IsFunctionScalar and IsProcedure properties then
 * read the stored type.
 */
using System;
using CLDBCommon;

using Newtonsoft.Json;


namespace ESCore
{
    /// <summary>
    /// SQL对象（存储过程、函数）的信息
    /// </summary>
    public class SqlObjectInfo
    {
        /// <summary>
        /// Alias adds this prefix, e.g. Name "Calc" gives "ES_Res_Calc".
        /// </summary>
        private const string aTmpProcName_Pre = "ES_Res_"; // 辨识为临时解析器存储过程

        /// <summary>
        /// Starts as P, so an object whose type was never set counts as a procedure.
        /// </summary>
        public Enum_SqlObjectType Type = Enum_SqlObjectType.P;
        public string Name = "";
        public string RecordsetCols = "";

        internal string Alias { get { return aTmpProcName_Pre + this.Name; } }

        #region 设置类型
        internal void SetTypeSub(string abbreType)
        {
            // Codes are trimmed but compared case-sensitively, so " FN " is accepted while "fn" is
            // rejected. This is the only setter that can produce IF.
            switch (abbreType.Trim())
            {
                case "P":
                    this.Type = Enum_SqlObjectType.P;
                    break;
                case "FN":
                    this.Type = Enum_SqlObjectType.FN;
                    break;
                case "TF":
                    this.Type = Enum_SqlObjectType.TF;
                    break;
                case "IF":
                    this.Type = Enum_SqlObjectType.IF;
                    break;
                default:
                    throw new ESCustomedException("unknow " + abbreType);
            }
        }

        internal void SetTypeSub(string strType, string isTable)
        {
            switch (strType.Trim().ToUpper())
            {
                case "PROCEDURE":
                    this.Type = Enum_SqlObjectType.P;
                    break;
                case "FUNCTION":
                    // Any isTable value other than YES, compared case-insensitively, gives a
                    // scalar function.
                    if (isTable.ToUpper() == "YES")
                        this.Type = Enum_SqlObjectType.TF;
                    else
                        this.Type = Enum_SqlObjectType.FN;
                    break;
                default:
                    throw new ESCustomedException("unknow " + strType);

            }
        }

        internal void SetTypeSubPostgreSQL(string strType, int intType)
        {
            switch (strType.Trim().ToUpper())
            {
                case "P":
                    this.Type = Enum_SqlObjectType.P;
                    break;
                case "F":
                    // A function whose intType equals Enum_FuncType.esTableFun becomes TF; every
                    // other intType becomes FN.
                    if (intType == (int)Enum_FuncType.esTableFun)
                        this.Type = Enum_SqlObjectType.TF;
                    else
                        this.Type = Enum_SqlObjectType.FN;
                    break;
                default:
                    throw new ESCustomedException("unknow " + strType);

            }
        }

        /// <summary>
        /// Same mapping as SetTypeSubPostgreSQL.
        /// </summary>
        internal void SetTypeSubKingbase(string strType, int intType)
        {
            switch (strType.Trim().ToUpper())
            {
                case "P":
                    this.Type = Enum_SqlObjectType.P;
                    break;
                case "F":
                    if (intType == (int)Enum_FuncType.esTableFun)
                        this.Type = Enum_SqlObjectType.TF;
                    else
                        this.Type = Enum_SqlObjectType.FN;
                    break;
                default:
                    throw new ESCustomedException("unknow " + strType);

            }
        }

        #endregion

        /// <summary>
        /// True for IF and TF, false for FN; IsFunctionScalar covers FN.
        /// </summary>
        internal bool IsFunctionTable { get { return this.Type == Enum_SqlObjectType.IF || this.Type == Enum_SqlObjectType.TF; } }

        internal bool IsFunctionScalar { get { return this.Type == Enum_SqlObjectType.FN; } }

        /// <summary>
        /// No two of the three classification properties are true for the same Type.
        /// </summary>
        internal bool IsProcedure { get { return this.Type == Enum_SqlObjectType.P; } }

    }


}
