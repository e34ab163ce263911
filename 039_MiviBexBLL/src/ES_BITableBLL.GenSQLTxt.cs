/*
 * Builds the SQL behind a BI table's data view from its stored nodes, node groups and relations,
 * then saves it on the table and returns it. The first pass walks each group in GroupId order and
 * turns the relations touching its nodes into one SQL text per group in grpSqlDict, either a union
 * or a join chain. The second pass handles every relation the first pass did not consume, treating
 * a group as a subquery and a node as its own view. Nodes and groups with no relation are then
 * full-joined in, and the result is wrapped as [TG] under the field list with aggregates, group by
 * and where or having. doneRelationList and fldNameRepeatNumDict persist across both passes, so a
 * relation is used at most once and repeated column names keep one running suffix count.
 */
using System;
using System.Data;
using System.Runtime.CompilerServices;
using MiviBex.Common;
using MiviBex.Model;
using MiviBex.DAL;
using System.Collections.Generic;
using System.Linq;

namespace MiviBex.BLL
{
    public partial class ES_BITableBLL
    {
        /// <summary>
        /// Returns the generated view SQL, or "" when the reloaded table has no usable fields or no
        /// nodes. errMsg is passed by reference to GetTable, and the new DataView is saved only if
        /// errMsg is still blank afterwards; the SQL is returned either way.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GenSQLTxt(ES_BITableModel biTable, ES_SesLogModel session, ref string errMsg)
        {
            // The node whose field list fixes the columns of a union. It is set from the first
            // left node met and is reset for each group and again before the top-level pass.
            ES_BITableReNodeModel unionGroupSrcNode = null;
            // Reloads the table by id, so only TableId is read from the argument; FieldList,
            // RuleSpec and DataView all come from the stored record.
            biTable = Get(new ES_BITableModel { TableId = biTable.TableId });
            // Fields with RefFldId > -1 in OrderNum order; this order becomes the column order of
            // the outer select. The query is deferred, so it is re-filtered and re-sorted each
            // time it is enumerated.
            var fldList = from fld in biTable.FieldList
                          where fld.RefFldId > -1
                          orderby fld.OrderNum
                          select fld;
            // GetList runs once when this query is built, but the sort is redone on every
            // enumeration. Because the same element instances come back each time, lookups by
            // reference in doneRelationList still match.
            var nodeList = from node in ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel { TableId = biTable.TableId })
                           orderby node.NodeId
                           select node;
            // Groups are processed in GroupId order, and each group's SQL is stored under its
            // GroupId.
            var grpList = from grp in ES_BITableReGroupBLL.GetList(new ES_BITableReGroupModel { TableId = biTable.TableId })
                          orderby grp.GroupId
                          select grp;

            // ReId order decides which top-level relation starts the join chain or the union text.
            var relationList = from r in ES_BITableRelationBLL.GetList(new ES_BITableRelationModel { TableId = biTable.TableId })
                          orderby r.ReId
                          select r;

            // FieldList is checked for null before fldList is counted, so a null source is never
            // enumerated. On this exit the stored DataView is cleared and saved before returning
            // "".
            if (biTable.FieldList == null || biTable.FieldList.Count == 0 || fldList.Count() == 0 ||
                nodeList == null || nodeList.Count() == 0)
            {
                biTable.DataView = "";
                Update(biTable);
                return "";
            }


            // Comma-separated outer select list, trimmed before use.
            string fldStr = "";
            string mStr = "", calStr = "";
            // Grouping columns, collected only when the query is aggregated.
            string orderM = "";
            // Table-wide filter. It starts with " where " and may be rewritten to " having ".
            string whereRuleSpec = "";


            // The outer query reads from the derived table [TG], so table qualifiers are stripped.
            // For example, with a node table Sales, "Sales.Amount>0" becomes " where Amount>0",
            // and a "[GrpSales]" token is removed entirely.
            if (!string.IsNullOrWhiteSpace(biTable.RuleSpec))
            {
                whereRuleSpec = " where " + biTable.RuleSpec;

                foreach (ES_BITableReNodeModel node in nodeList)
                {
                    whereRuleSpec = whereRuleSpec.Replace("[Grp" + node.NodeTable.TableName + "]", "");
                    whereRuleSpec = whereRuleSpec.Replace(node.NodeTable.TableName + ".", "");
                }
            }

            // Nodes not named by any relation on either side. Later they are full-joined without
            // an on clause, inside their group or at the top level when GroupId <= 0.
            List<ES_BITableReNodeModel> unionGroupNodeList = new List<ES_BITableReNodeModel>();
            foreach (var node in nodeList)
            {                
                if (relationList.FirstOrDefault(r => r.LNodeId == node.NodeId || r.RNodeId == node.NodeId) == null)
                { 
                    unionGroupNodeList.Add(node);
                }
                
            }

            // Groups not named by any relation through LGroupId or RGroupId. Their stored SQL is
            // full-joined into the final from clause as [GrpN].
            List<ES_BITableReGroupModel> unionGroupList = new List<ES_BITableReGroupModel>();
            foreach (var grp in grpList)
            {
                if (relationList.FirstOrDefault(r => r.LGroupId == grp.GroupId || r.RGroupId == grp.GroupId) == null)
                {
                    unionGroupList.Add(grp);
                }
            }

            // Shared by both passes, so a relation consumed while building a group is skipped in
            // the top-level pass.
            List<ES_BITableRelationModel> doneRelationList = new List<ES_BITableRelationModel>();
            string unionGroupSql = "";
            string unionGroupWhere = "";
            // GroupId to that group's SQL. It is read when a top-level relation names a group and
            // when unrelated groups are added at the end.
            Dictionary<int, string> grpSqlDict = new Dictionary<int, string>();

            // Aliases already in the current join chain. The list decides whether a relation
            // starts the chain, adds a new full-joined pair, or extends the chain with only the
            // side that is missing.
            List<string> joinTableLst = new List<string>();
            // Maps a source field id to a ";"-terminated list of right field ids it was paired
            // with in unions. GetDataByDict reads it when matching relation fields.
            Dictionary<int, string> rreFidDict = new Dictionary<int, string>();
            // True after a join relation and false after a union relation. It therefore reflects
            // the kind of the last relation handled, which decides how group SQL and the final
            // from clause are assembled.
            bool isHasGroup2 = true;
            // Counts each emitted column name. The first use is stored as 0 and emitted plain;
            // later uses get a suffix. For example, Code in node A1 and then in B2 gives
            // "[A1].[Code]" and then "[B2].[Code] as [Code1]". The count runs across every group
            // and the top-level pass.
            Dictionary<string, int> fldNameRepeatNumDict = new Dictionary<string, int>();
            // Per-group state is reset here. doneRelationList and fldNameRepeatNumDict are not
            // reset, so their effect carries into later groups.
            foreach (ES_BITableReGroupModel grp in grpList)
            {
                unionGroupSql = "";
                unionGroupWhere = "";
                string unionLSql = "";
                string unionRSql = "";
                joinTableLst.Clear();
                rreFidDict.Clear();
                unionGroupSrcNode = null;
                isHasGroup2 = true;

                // Every relation touching a node of this group is processed here, even one whose
                // other end lies outside the group.
                foreach (var grpNode in nodeList.Where(n => n.GroupId == grp.GroupId))
                {
                    foreach (var rel in relationList.Where(re => re.LNodeId == grpNode.NodeId || re.RNodeId == grpNode.NodeId))
                    {
                        // A relation between two nodes of the same group is reached from both
                        // nodes; this check keeps its SQL from being emitted twice.
                        if (doneRelationList.Contains(rel))
                        {
                            continue;
                        }
                        doneRelationList.Add(rel);

                        var lNode = nodeList.FirstOrDefault(n => n.NodeId == rel.LNodeId);
                        // Only the first relation sets the source node, so every later union arm
                        // in this group is aligned to that node's columns.
                        if (unionGroupSrcNode == null)
                        {
                            unionGroupSrcNode = lNode;
                        }
                        var rNode = nodeList.FirstOrDefault(n => n.NodeId == rel.RNodeId);

                        // For a union, the left select lists the source node's fields. Each right
                        // arm projects the matching right field under the left name, or null, so
                        // both arms keep the same column count.
                        if (rel.ReType == (int)ERelationType.UNION_LEFT)
                        {
                            isHasGroup2 = false;
                            // Example: source fields Id and Name, with a relation pairing Id to
                            // right field Code. This gives a left list of "[T3].[Id],[T3].[Name]"
                            // and a right list of "[Code] as [Id],null,".
                            foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(unionGroupSrcNode.NodeTable))
                            {
                                var fldName = GetFldName(nodeTableField);
                                bool isContainNewFld = false;

                                if (fldNameRepeatNumDict.ContainsKey(fldName))
                                {
                                    fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName] + 1;
                                    unionLSql += "[" + unionGroupSrcNode.NodeTable.TableName + unionGroupSrcNode.NodeId + "].[" + fldName
                                    + "] as [" + fldName + fldNameRepeatNumDict[fldName] + "],";
                                }
                                else
                                {
                                    fldNameRepeatNumDict[fldName] = 0;
                                    unionLSql += "[" + unionGroupSrcNode.NodeTable.TableName + unionGroupSrcNode.NodeId + "].[" + fldName + "],";
                                }

                                // A source field matches a relation pair either by the pair's left
                                // field id itself or by the id GetDataByDict returns from
                                // rreFidDict for that left id.
                                foreach (ES_BITableReFldModel reFld in rel.ReFldList)
                                {
                                    int ldataFldId = GetDataByDict(rreFidDict, reFld.LTableFldId);
                                    if (nodeTableField.TableFldId == reFld.LTableFldId || nodeTableField.TableFldId == ldataFldId)
                                    {
                                        // The right field is fetched by id through a separate
                                        // query, because rNode's field list is not searched here.
                                        var rFldName = GetFldName(ES_BITableFieldBLL.GetList(new ES_BITableFieldModel { TableFldId = reFld.RTableFldId }).FirstOrDefault());
                                        unionRSql += "[" + rFldName + "] as [" + fldName + "],";
                                        isContainNewFld = true;

                                        // Every right field id paired with this source field is
                                        // appended, for example "12;" and then "12;15;".
                                        if (rreFidDict.ContainsKey(nodeTableField.TableFldId))
                                        {
                                            rreFidDict[nodeTableField.TableFldId] = rreFidDict[nodeTableField.TableFldId] + "" + reFld.RTableFldId + ";";
                                        }
                                        else
                                        {
                                            rreFidDict.Add(nodeTableField.TableFldId, "" + reFld.RTableFldId + ";");
                                        }
                                    }
                                }

                                if (!isContainNewFld)
                                {
                                    unionRSql += "null,";
                                }
                            }

                            // When the group already has union text, only a new right arm is
                            // appended. Otherwise the text starts with the left select followed by
                            // the first right arm.
                            if (grpSqlDict.ContainsKey(grp.GroupId))
                            {
                                grpSqlDict[grp.GroupId] = grpSqlDict[grp.GroupId] + " union select " + unionRSql.TrimEnd(',') + " from "
                                    + rNode.NodeTable.DataView + " as " + rNode.NodeTable.TableName + rNode.NodeId;
                            }
                            else
                            {
                                grpSqlDict[grp.GroupId] = "select " + unionLSql.TrimEnd(',') + " from " + lNode.NodeTable.DataView + " as ["
                                    + lNode.NodeTable.TableName + lNode.NodeId + "] union select " + unionRSql.TrimEnd(',') + " from "
                                    + rNode.NodeTable.DataView + " as [" + rNode.NodeTable.TableName + rNode.NodeId + "]";
                            }
                        }
                        else
                        {
                            // For a join, all fields of both nodes enter the column list with
                            // repeat suffixes, and the on clause pairs the relation's field ids.
                            isHasGroup2 = true;
                            foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(lNode.NodeTable))
                            {
                                var fldName = GetFldName(nodeTableField);

                                if (fldNameRepeatNumDict.ContainsKey(fldName))
                                {
                                    fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName] + 1;
                                    unionGroupSql += "[" + lNode.NodeTable.TableName + lNode.NodeId + "].[" + fldName
                                    + "] as [" + fldName + fldNameRepeatNumDict[fldName] + "],";
                                }
                                else
                                {
                                    fldNameRepeatNumDict[fldName] = 0;
                                    unionGroupSql += "[" + lNode.NodeTable.TableName + lNode.NodeId + "].[" + fldName + "],";
                                }
                            }

                            foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(rNode.NodeTable))
                            {
                                var fldName = GetFldName(nodeTableField);

                                if (fldNameRepeatNumDict.ContainsKey(fldName))
                                {
                                    fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName] + 1;
                                    unionGroupSql += "[" + rNode.NodeTable.TableName + rNode.NodeId + "].[" + fldName
                                    + "] as [" + fldName + fldNameRepeatNumDict[fldName] + "],";
                                }
                                else
                                {
                                    fldNameRepeatNumDict[fldName] = 0;
                                    unionGroupSql += "[" + rNode.NodeTable.TableName + rNode.NodeId + "].[" + fldName + "],";
                                }
                            }

                            // Example: pairs Id–AId and Org–Org between A1 and B2 give
                            // "[A1].[Id]=[B2].[AId] and [A1].[Org]=[B2].[Org]".
                            string onStr = "";
                            foreach (ES_BITableReFldModel reFld in rel.ReFldList)
                            {
                                var lFldName = GetFldName(lNode.NodeTable.FieldList.FirstOrDefault(f => f.TableFldId == reFld.LTableFldId));
                                var rFldName = GetFldName(rNode.NodeTable.FieldList.FirstOrDefault(f => f.TableFldId == reFld.RTableFldId));

                                if (onStr == "")
                                {
                                    onStr = "[" + lNode.NodeTable.TableName + lNode.NodeId + "].[" + lFldName + "]=["
                                        + rNode.NodeTable.TableName + rNode.NodeId + "].[" + rFldName + "]";
                                }
                                else
                                {
                                    onStr += " and [" + lNode.NodeTable.TableName + lNode.NodeId + "].[" + lFldName + "]=["
                                        + rNode.NodeTable.TableName + rNode.NodeId + "].[" + rFldName + "]";
                                }
                            }

                            onStr = " on " + onStr;
                            // The first join starts the chain as "leftView as [L] <join text>
                            // rightView as [R] on ...". The join keyword is the JoinTypeDict entry
                            // for ReType.
                            if (unionGroupWhere == "")
                            {
                                joinTableLst.Add(lNode.NodeTable.TableName + lNode.NodeId);
                                joinTableLst.Add(rNode.NodeTable.TableName + rNode.NodeId);
                                unionGroupWhere += "" + lNode.NodeTable.DataView + " as [" + lNode.NodeTable.TableName + lNode.NodeId + "] "
                                    + JoinTypeDict[rel.ReType] + " " + rNode.NodeTable.DataView + " as ["
                                    + rNode.NodeTable.TableName + rNode.NodeId + "]" + onStr;
                            }
                            else if (!joinTableLst.Contains(lNode.NodeTable.TableName + lNode.NodeId)
                                && !joinTableLst.Contains(rNode.NodeTable.TableName + rNode.NodeId))
                            {
                                // Neither alias is in the chain yet, so the pair is attached with
                                // a full join; its own on clause applies only to the pair.
                                joinTableLst.Add(lNode.NodeTable.TableName + lNode.NodeId);
                                joinTableLst.Add(rNode.NodeTable.TableName + rNode.NodeId);
                                unionGroupWhere += " full join " + lNode.NodeTable.DataView + " as [" + lNode.NodeTable.TableName + lNode.NodeId + "] "
                                    + JoinTypeDict[rel.ReType] + " " + rNode.NodeTable.DataView + " as ["
                                    + rNode.NodeTable.TableName + rNode.NodeId + "]" + onStr;
                            }
                            else
                            {
                                // When one side is already joined, only the missing side is added
                                // with the relation's join text and on clause. When both sides are
                                // present, nothing is added.
                                if (!joinTableLst.Contains(lNode.NodeTable.TableName + lNode.NodeId))
                                {
                                    joinTableLst.Add(lNode.NodeTable.TableName + lNode.NodeId);
                                    unionGroupWhere += JoinTypeDict[rel.ReType] + " " + lNode.NodeTable.DataView + " as ["
                                        + lNode.NodeTable.TableName + lNode.NodeId + "]" + onStr;
                                }

                                if (!joinTableLst.Contains(rNode.NodeTable.TableName + rNode.NodeId))
                                {
                                    joinTableLst.Add(rNode.NodeTable.TableName + rNode.NodeId);
                                    unionGroupWhere += JoinTypeDict[rel.ReType] + " " + rNode.NodeTable.DataView + " as ["
                                        + rNode.NodeTable.TableName + rNode.NodeId + "]" + onStr;
                                }
                            }
                        }
                    }
                }

                // Rewrites "Table[" to "Table<NodeId>[" so the group filter uses the node aliases;
                // for example, "Orders[" becomes "Orders4[" for node 4.
                var ruleSpec = string.IsNullOrWhiteSpace(grp.RuleSpec) ? "" : " where " + grp.RuleSpec;
                foreach (var node in nodeList)
                {
                    ruleSpec = ruleSpec.Replace(node.NodeTable.TableName + "[", node.NodeTable.TableName + node.NodeId+"[");
                }
                // Join-style group, or a group without relations: its unrelated nodes add their
                // columns and are full-joined onto the chain, giving "select cols from chain" plus
                // the filter.
                if (isHasGroup2)
                {
                    foreach (ES_BITableReNodeModel node in unionGroupNodeList.Where(n => n.GroupId == grp.GroupId))
                    {
                        foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(node.NodeTable))
                        {
                            var fldName = GetFldName(nodeTableField);

                            if (fldNameRepeatNumDict.ContainsKey(fldName))
                            {
                                fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName] + 1;
                                unionGroupSql += "[" + node.NodeTable.TableName+node.NodeId + "].[" + fldName
                                + "] as [" + fldName + fldNameRepeatNumDict[fldName] + "],";
                            }
                            else
                            {
                                fldNameRepeatNumDict[fldName] = 0;
                                unionGroupSql += "[" + node.NodeTable.TableName+node.NodeId + "].[" + fldName + "],";
                            }
                        }

                        if (string.IsNullOrWhiteSpace(unionGroupWhere))
                        {
                            unionGroupWhere = "" + node.NodeTable.DataView + " as [" + node.NodeTable.TableName + node.NodeId + "]";
                        }
                        else
                        {
                            unionGroupWhere = unionGroupWhere + " full join " + node.NodeTable.DataView + " as [" + node.NodeTable.TableName + node.NodeId + "]";
                        }
                    }
                    // This assignment replaces any union text stored for the group earlier.
                    grpSqlDict[grp.GroupId] = "select " + unionGroupSql.TrimEnd(',') + " from " + unionGroupWhere
                        + ruleSpec;
                }
                else
                {
                    // Union-style group: unrelated nodes become a bare "view as [alias]" entry
                    // when the group has no text yet. Otherwise they are full-joined after the
                    // existing union text.
                    foreach (ES_BITableReNodeModel node in unionGroupNodeList.Where(n => n.GroupId == grp.GroupId))
                    {
                        if (!grpSqlDict.ContainsKey(grp.GroupId) || string.IsNullOrWhiteSpace(grpSqlDict[grp.GroupId]))
                        {
                            grpSqlDict[grp.GroupId] = "" + node.NodeTable.DataView + " as [" + node.NodeTable.TableName + node.NodeId + "]";
                        }
                            
                        else
                        {
                            grpSqlDict[grp.GroupId] = grpSqlDict[grp.GroupId] + " full join " + node.NodeTable.DataView + " as [" +
                                node.NodeTable.TableName + node.NodeId + "]";
                        }
                            
                    }
                    // With no join columns or no chain, the stored entry is kept. If it already
                    // begins with "select " plus DBWrapper.Top, only the filter is appended;
                    // otherwise it is wrapped as "(select ...)as [Grp]" with the filter.
                    if (string.IsNullOrWhiteSpace(unionGroupSql) || string.IsNullOrWhiteSpace(unionGroupWhere))
                    {
                        //当没有更多实体时,是独立实体
                        if (grpSqlDict.ContainsKey(grp.GroupId))
                        {
                            if (grpSqlDict[grp.GroupId].Trim().StartsWith("select " + MiviBex.Common.DBWrapper.Top))
                            {
                                grpSqlDict[grp.GroupId] = grpSqlDict[grp.GroupId]+ ruleSpec;
                                continue;
                            }

                            grpSqlDict[grp.GroupId] = "(select " + grpSqlDict[grp.GroupId]
                                + ")as [Grp]" + ruleSpec;
                            continue;
                        }
                    }

                    // Reached when join relations also produced columns and a chain; the join
                    // select then replaces whatever the dictionary held for the group.
                    grpSqlDict[grp.GroupId] = "select " + unionGroupSql.TrimEnd(',') + " from " + unionGroupWhere
                        + ruleSpec;
                }
                
            }

            // Per-group state is reset for the top-level pass. The repeat counts and the consumed
            // relations are deliberately kept.
            unionGroupSql = "";
            unionGroupWhere = "";
            joinTableLst.Clear();
            unionGroupSrcNode = null;
            rreFidDict.Clear();
            // Each relation not consumed in the group pass links two groups, two nodes, or a group
            // and a node.
            foreach (ES_BITableRelationModel r in relationList)
            {
                if (doneRelationList.Contains(r))
                {
                    continue;
                }
                doneRelationList.Add(r);

                string lGrpSql = "";
                string lGrpName = "";

                // Left side is a group. The relation's ReFld record gives a left field id, and the
                // group's node with NodeId equal to LGroupId or LNodeId that owns that field
                // becomes the union source. For a join, "[GrpN].*" is added once.
                if (r.LGroupId > 0)
                {
                    var ltfid = ES_BITableReFldBLL.Get(new ES_BITableReFldModel { ReId = r.ReId }).LTableFldId;
                    var rList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel{ GroupId = r.LGroupId});
                    ES_BITableReNodeModel lNode = rList.FirstOrDefault(n => (new[] { r.LGroupId, r.LNodeId }).Contains(n.NodeId) && n.NodeTable.FieldList.Exists(f => f.TableFldId == ltfid));
                    lGrpSql = grpSqlDict[r.LGroupId];
                    if (r.ReType == (int)ERelationType.UNION_LEFT)
                    {
                        if (unionGroupSrcNode == null)
                        {
                            unionGroupSrcNode = lNode;
                        }
                    }
                    else if (!unionGroupSql.Contains("[Grp" + r.LGroupId + "].*"))
                    {
                        unionGroupSql += " [Grp" + r.LGroupId + "].*,";
                    }
                    
                    lGrpName = "Grp" + r.LGroupId;
                    
                }
                else
                {
                    // Left side is a node. It is found among nodes with NodeId equal to LGroupId
                    // or LNodeId that own a field used as a left field; its DataView is the source
                    // and its fields are listed with repeat suffixes.
                    var lNode = nodeList.FirstOrDefault(n => new[] { r.LGroupId, r.LNodeId }.Contains(n.NodeId) && n.NodeTable.FieldList.Exists(f => r.ReFldList.Exists(rf => rf.LTableFldId == f.TableFldId)));
                    lGrpSql = lNode.NodeTable.DataView;

                    // Only the first top-level union relation fixes the source node.
                    if (r.ReType == (int)ERelationType.UNION_LEFT && unionGroupSrcNode == null)
                    {//以base实体为准
                        unionGroupSrcNode = lNode;
                    }

                    foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(lNode.NodeTable))
                    {
                        var fldName = GetFldName(nodeTableField) ;

                        if (fldNameRepeatNumDict.ContainsKey(fldName))
                        {
                            fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName]+1;
                            unionGroupSql += "[" + lNode.NodeTable.TableName + lNode.NodeId +"].[" + fldName
                            + "] as [" + fldName+ fldNameRepeatNumDict[fldName] + "],";
                        }
                        else
                        {
                            fldNameRepeatNumDict[fldName] = 0;
                            unionGroupSql += "[" + lNode.NodeTable.TableName + lNode.NodeId + "].[" + fldName + "],";
                        }
                    }
                    
                    lGrpName = lNode.NodeTable.TableName + lNode.NodeId;
                    
                }

                var rGrpSql = "";
                var rGrpName = "";
                // Right side: a group contributes "[GrpN].*" once. A node contributes its columns,
                // found the same way as the left node but through the right field ids.
                if (r.RGroupId > 0)
                {
                    rGrpSql = grpSqlDict[r.RGroupId];
                    if (!unionGroupSql.Contains("[Grp" + r.RGroupId + "].*"))
                    {
                        unionGroupSql += " [Grp" + r.RGroupId + "].*,";
                    }
                        
                    rGrpName = "Grp" + r.RGroupId;
                }
                else
                {
                    var rNode = nodeList.FirstOrDefault(n => new[] { r.RGroupId, r.RNodeId }.Contains(n.NodeId) && n.NodeTable.FieldList.Exists(f => r.ReFldList.Exists(rf => rf.RTableFldId == f.TableFldId)));
                    rGrpSql = rNode.NodeTable.DataView;
                    foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(rNode.NodeTable))
                    {
                        var fldName = GetFldName(nodeTableField) ;

                        if (fldNameRepeatNumDict.ContainsKey(fldName))
                        {
                            fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName] + 1;
                            unionGroupSql += "[" + rNode.NodeTable.TableName + rNode.NodeId + "].[" + fldName
                            + "] as [" + fldName + fldNameRepeatNumDict[fldName] + "],";
                        }
                        else
                        {
                            fldNameRepeatNumDict[fldName] = 0;
                            unionGroupSql += "[" + rNode.NodeTable.TableName + rNode.NodeId + "].[" + fldName + "],";
                        }
                    }
                   
                    rGrpName = rNode.NodeTable.TableName + rNode.NodeId;
                }


                // Top-level union: selectFldStr collects the left arm's column names, and mngOnStr
                // collects the right arm's projections in the same order.
                if (r.ReType == (int)ERelationType.UNION_LEFT)
                {
                    isHasGroup2 = false;
                    string selectFldStr = "", mngOnStr = "";
                    // bRelate is the relation whose ReId equals the source node's RelateId. When
                    // it exists and is a join, every node in the source's group supplies columns;
                    // otherwise only the source node does.
                    ES_BITableRelationModel bRelate = relationList.FirstOrDefault(rr => rr.ReId == unionGroupSrcNode.RelateId);
                    var srcNodeList = nodeList.Where(n => n.GroupId == unionGroupSrcNode.GroupId);
                    if (bRelate == null || bRelate.ReType == (int)ERelationType.UNION_LEFT)
                    {
                        srcNodeList = nodeList.Where(n => n.NodeId == unionGroupSrcNode.NodeId);
                    }

                    foreach (var srcNode in srcNodeList)
                    {
                        foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(srcNode.NodeTable))
                        {
                            var fldName = GetFldName(nodeTableField) ;
                            bool isContainNewFld = false;

                            // The counts are advanced even though nothing is emitted. This gives
                            // the suffix search below an upper bound when the same name appears
                            // again.
                            if (fldNameRepeatNumDict.ContainsKey(fldName))
                            {
                                fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName] + 1;

                            }
                            else
                            {
                                fldNameRepeatNumDict[fldName] = 0;

                            }

                            foreach (ES_BITableReFldModel reFld in r.ReFldList)
                            {
                                int ldataFldId = GetDataByDict(rreFidDict, reFld.LTableFldId);
                                if (nodeTableField.TableFldId == reFld.LTableFldId || nodeTableField.TableFldId == ldataFldId)
                                {
                                    var rFldName = GetFldName(ES_BITableFieldBLL.GetList(new ES_BITableFieldModel { TableFldId = reFld.RTableFldId }).FirstOrDefault());
                                    if (fldNameRepeatNumDict.ContainsKey(rFldName))
                                    {
                                        fldNameRepeatNumDict[rFldName] = fldNameRepeatNumDict[rFldName] + 1;
                                    }
                                    else
                                    {
                                        fldNameRepeatNumDict[rFldName] = 0;
                                    }

                                    // Looks for the right field's alias in the select list of
                                    // rGrpSql. The list is taken by uppercasing, dropping "(SELECT
                                    // " and cutting at the first "FROM ", so the comparison
                                    // ignores case.
                                    var findUnionLtbl = rGrpSql.ToUpper().Replace("(SELECT ", "");
                                    findUnionLtbl = findUnionLtbl.Substring(0,findUnionLtbl.IndexOf("FROM "));

                                    if (findUnionLtbl.Contains((" as [" + rFldName + "]").ToUpper()) || findUnionLtbl.Contains(("].[" + rFldName + "] as [" + rFldName).ToUpper()))
                                    {
                                        // Tries suffixes 1 to 100. For example, if the list holds
                                        // "[B2].[Code] as [Code1]", rFldName becomes "Code1"; if
                                        // no suffix matches, the plain name is kept.
                                        for (int i = 1; i <= 100; i++)
                                        {
                                            if (findUnionLtbl.Contains(("].[" + rFldName + "] as [" + rFldName + "" + i + "]").ToUpper()))
                                            {
                                                rFldName = rFldName + "" + i;
                                                break;
                                            }
                                        }
                                    }

                                    mngOnStr += "[" + rFldName + "] as [" + fldName + "],";

                                    isContainNewFld = true;

                                    // Unlike the group pass, only the first right field paired
                                    // with a source field is recorded.
                                    if (!rreFidDict.ContainsKey(nodeTableField.TableFldId))
                                    {
                                        rreFidDict.Add(nodeTableField.TableFldId, "" + reFld.RTableFldId + ";");
                                    }
                                }

                            }

                            // When the name was already used in this left list and has repeats,
                            // the first suffixed alias found in lGrpSql replaces it, for example
                            // Name becomes Name1.
                            if (selectFldStr.Contains("[" + fldName + "],") && fldNameRepeatNumDict[fldName] > 0)
                            {
                                for (int i = 1; i <= fldNameRepeatNumDict[fldName]; i++)
                                {
                                    if (lGrpSql.Contains("].[" + fldName + "] as [" + fldName + "" + i + "]"))
                                    {
                                        fldName = fldName + "" + i;
                                        break;
                                    }
                                }
                            }

                            selectFldStr = selectFldStr + "[" + fldName + "],";

                            if (!isContainNewFld)
                            {
                                mngOnStr += "null,";
                            }
                                
                        }

                        
                    }

                    // The first union relation writes both arms. Each later one appends only a
                    // right arm under the existing left column list.
                    if (!string.IsNullOrWhiteSpace(calStr))
                    {
                        calStr = calStr + " union select " + mngOnStr.TrimEnd(',') + " from " + rGrpSql + " as [" + rGrpName + "]";
                    }
                    else
                    {
                        calStr = "select " + selectFldStr.TrimEnd(',') + " from " + lGrpSql + " as [" + lGrpName + "] union select "
                            + mngOnStr.TrimEnd(',') + " from " + rGrpSql + " as [" + rGrpName + "]";
                    }
                }
                else
                {
                    // Top-level join: each side is referenced by its group alias or node alias,
                    // and the on clause pairs that side's fields.
                    isHasGroup2 = true;
                    string onStr = "";

                    foreach (ES_BITableReFldModel reFld in r.ReFldList)
                    {
                        var lFldName = GetFldName(ES_BITableFieldBLL.GetList(new ES_BITableFieldModel { TableFldId = reFld.LTableFldId }).FirstOrDefault());
                        var rFldName = GetFldName(ES_BITableFieldBLL.GetList(new ES_BITableFieldModel { TableFldId = reFld.RTableFldId }).FirstOrDefault());

                        string lAsTmp = "[" + lGrpName + "].[" + lFldName + "]";
                        string rAsTmp = "[" + rGrpName + "].[" + rFldName + "]";

                        // A repeated name is switched to the suffixed alias found in the left SQL.
                        // For example, with count 1 and "].[Code] as [Code1]" present,
                        // "[Grp2].[Code]" becomes "[Grp2].[Code1]".
                        if (fldNameRepeatNumDict.Keys.Contains(lFldName) && fldNameRepeatNumDict[lFldName] > 0)
                        {
                            for (int i = 1; i <= fldNameRepeatNumDict[lFldName]; i++)
                            {
                                if (lGrpSql.Contains("].[" + lFldName + "] as [" + lFldName + "" + i + "]"))
                                {
                                    lAsTmp = lAsTmp.TrimEnd(']') + "" + i + "]";
                                    break;
                                }
                            }
                        }

                        if (fldNameRepeatNumDict.Keys.Contains(rFldName) && fldNameRepeatNumDict[rFldName] > 0)
                        {
                            for (int i = 1; i <= fldNameRepeatNumDict[rFldName]; i++)
                            {
                                if (rGrpSql.Contains("].[" + rFldName + "] as [" + rFldName + "" + i + "]"))
                                {
                                    rAsTmp = rAsTmp.TrimEnd(']') + "" + i + "]";
                                    break;
                                }
                            }
                        }

                        if (onStr == "")
                        {
                            onStr = lAsTmp + "=" + rAsTmp;
                        }
                        else
                        {
                            onStr += " and " + lAsTmp + "=" + rAsTmp;
                        }
                    }

                    onStr = " on " + onStr;
                    // Chain rules match the group pass, but each side here is a parenthesised
                    // subquery aliased by group or node.
                    if (unionGroupWhere == "")
                    {
                        joinTableLst.Add(lGrpName);
                        joinTableLst.Add(rGrpName);
                        unionGroupWhere += "(" + lGrpSql + ") as [" + lGrpName + "] " + JoinTypeDict[r.ReType] + " ("
                            + rGrpSql + ") as [" + rGrpName + "]" + onStr;
                    }
                    else if (!joinTableLst.Contains(lGrpName) && !joinTableLst.Contains(rGrpName))
                    {
                        joinTableLst.Add(lGrpName);
                        joinTableLst.Add(rGrpName);
                        unionGroupWhere += " full join (" + lGrpSql + ") as [" + lGrpName + "] " + JoinTypeDict[r.ReType] + " ("
                            + rGrpSql + ") as [" + rGrpName + "]" + onStr;
                    }
                    else
                    {
                        if (!joinTableLst.Contains(lGrpName))
                        {
                            joinTableLst.Add(lGrpName);
                            unionGroupWhere += JoinTypeDict[r.ReType] + " (" + lGrpSql + ") as [" + lGrpName + "]" + onStr;
                        }

                        if (!joinTableLst.Contains(rGrpName))
                        {
                            joinTableLst.Add(rGrpName);
                            unionGroupWhere += JoinTypeDict[r.ReType] + " (" + rGrpSql + ") as [" + rGrpName + "]" + onStr;
                        }
                    }
                }
            }//end关系


            // When the last relation handled was a union and union text exists, that union becomes
            // derived table [TG], replacing the columns and chain built so far.
            if(!isHasGroup2 && !string.IsNullOrWhiteSpace(calStr))
            {
                unionGroupSql = " [TG].*,";
                unionGroupWhere = "(" + calStr + ")as [TG]";
            }


            // Ungrouped nodes with no relation add their columns and are full-joined in without an
            // on clause.
            foreach (ES_BITableReNodeModel node in unionGroupNodeList.Where(n => n.GroupId <= 0))
            {
                foreach (ES_BITableFieldModel nodeTableField in GetFinalFldList(node.NodeTable))
                {
                    var fldName = GetFldName(nodeTableField);

                    if (fldNameRepeatNumDict.ContainsKey(fldName))
                    {
                        fldNameRepeatNumDict[fldName] = fldNameRepeatNumDict[fldName] + 1;
                        unionGroupSql += "[" + node.NodeTable.TableName + node.NodeId + "].[" + fldName
                        + "] as [" + fldName + fldNameRepeatNumDict[fldName] + "],";
                    }
                    else
                    {
                        fldNameRepeatNumDict[fldName] = 0;
                        unionGroupSql += "[" + node.NodeTable.TableName + node.NodeId + "].[" + fldName + "],";
                    }
                }

                if(string.IsNullOrWhiteSpace(unionGroupWhere))
                {
                    unionGroupWhere = "" + node.NodeTable.DataView + " as [" + node.NodeTable.TableName + node.NodeId + "]";
                }
                else
                {
                    unionGroupWhere += " full join " + node.NodeTable.DataView + " as [" + node.NodeTable.TableName + node.NodeId + "]";
                }
            }

            // Each unrelated group is added as "[GrpN].*" over its stored SQL.
            foreach (ES_BITableReGroupModel grp in unionGroupList)
            {
                unionGroupSql += " [Grp" + grp.GroupId + "].*,";
                if (string.IsNullOrWhiteSpace(unionGroupWhere))
                {
                    unionGroupWhere = "(" + grpSqlDict[grp.GroupId] + ") as [Grp" + grp.GroupId + "]";
                }
                else
                {
                    unionGroupWhere += " full join (" + grpSqlDict[grp.GroupId] + ") as [Grp" + grp.GroupId + "]";
                }
            }

            ///生成视图非查询最后的sql            
            calStr = "select " + unionGroupSql.TrimEnd(',') + " from " + unionGroupWhere;
            // From here the dictionary is reused to make the outer output aliases unique.
            fldNameRepeatNumDict.Clear();
            ///生成计算性质字段与汇总方式
            int minusFldCount = biTable.FieldList.Count(f => f.RefFldId > 0);
            // RefFldId > 0 fields are counted, while fldList also admits 0. CondHasSumMode, given
            // the uppercased where clause, yields the final count; a positive count selects the
            // aggregated form with group by and having.
            minusFldCount = CondHasSumMode(whereRuleSpec.ToUpper(), minusFldCount);

            // Collects the EQUAL fields processed so far, so a median column receives only the
            // grouping columns that precede it in OrderNum order.
            List<string> medianList = new List<string>();
            foreach (ES_BITableFieldModel fld in fldList)
            {
                string fldText = "";
                // A plain field uses its DataField's FldName, or Rename when DataField is null. A
                // formula containing FormulaText.FIELD_LD uses the piece at index 1 after
                // splitting CalFormula on the regex \^.
                if (string.IsNullOrWhiteSpace(fld.CalFormula) || !fld.CalFormula.Contains(FormulaText.FIELD_LD))
                { fldText = fld.DataField == null ? fld.Rename : fld.DataField.FldName; }
                else
                {
                    //当是计算项时,因为view函数带了table.fld,所以只截图fld，否则会出现带了table.table.fld
                    fldText = fld.CalFormula.RegSplit(@"\^")[1];
                }
                // Table qualifiers are removed because the outer select reads unqualified columns
                // from [TG].
                foreach (ES_BITableReNodeModel node in nodeList)
                {
                    fldText = fldText.Replace(node.NodeTable.TableName + ".", "");
                }

                // A field whose text ends up empty is deleted from storage and left out of the
                // query.
                if (string.IsNullOrWhiteSpace(fldText))
                {
                    ES_BITableFieldBLL.Delete(fld.TableFldId);
                    continue;
                }

                // The output alias falls back to the field text. A repeated alias gets a running
                // suffix, so a second "Amount" becomes "Amount1".
                string fldNm = GetFldName(fld);

                fldNm = string.IsNullOrWhiteSpace(fldNm) ? fldText : fldNm;

                if(fldNameRepeatNumDict.Keys.Contains(fldNm))
                {
                    fldNameRepeatNumDict[fldNm] = fldNameRepeatNumDict[fldNm] + 1;
                    fldNm += "" + fldNameRepeatNumDict[fldNm];
                }
                else
                {
                    fldNameRepeatNumDict[fldNm] = 0;
                }


                // EQUAL fields are selected as they are. In the aggregated form they also enter
                // the group by list and the median column list.
                if (fld.SumMode == (int)ESumMode.EQUAL)
                {
                    fldStr += " " + fldText + " as [" + fldNm + "],";
                    if (minusFldCount > 0)
                    {
                        orderM = orderM + " " + fldText + ",";
                        medianList.Add(fldText);
                    }
                }
                else if (fld.SumMode > 0)
                {
                    // A positive SumMode wraps the text in the matching aggregate, and SUM is used
                    // for any positive value without its own case. A SumMode that is neither EQUAL
                    // nor positive adds no column.
                    switch (fld.SumMode)
                    {
                        case (int)ESumMode.AVRAGE:
                            fldStr += "avg(" + fldText + ") as [" + fldNm + "],";
                            break;
                        case (int)ESumMode.MAX:
                            fldStr += "MAX(" + fldText + ") as [" + fldNm + "],";
                            break;
                        case (int)ESumMode.MIN:
                            fldStr += "MIN(" + fldText + ") as [" + fldNm + "],";
                            break;
                        case (int)ESumMode.MEDIAN:
                            // GenMedianSql receives the grouping columns collected so far, the
                            // bracketed field text and the parenthesised inner query.
                            fldStr += GenMedianSql(medianList, "[" + fldText + "]", "(" + calStr + ")") + " as [" + fldNm + "],";
                            break;
                        case (int)ESumMode.COUNT:
                            fldStr += "count(" + fldText + ") as [" + fldNm + "],";
                            break;
                        case (int)ESumMode.NUM_COUNT:
                            fldStr += "count(DISTINCT " + fldText + ") as [" + fldNm + "],";
                            break;
                        case (int)ESumMode.CUSTOM:
                            fldStr += " (" + fldText + ") as [" + fldNm + "],";
                            break;
                        case (int)ESumMode.SUM:
                        default:
                            fldStr += "sum(" + fldText + ") as [" + fldNm + "],";
                            break;
                    }
                }
            }
            
            fldStr =fldStr.TrimEnd(',');
            // Grouping columns are comma-joined after " group by ".
            if (!string.IsNullOrWhiteSpace(orderM))
            {
                orderM = " group by " + orderM.TrimEnd(',');
            }

            if(!string.IsNullOrWhiteSpace(mStr))
            {
                mStr = "," + mStr.TrimEnd(',');
            }

            //统计生成带汇总函数的sql
            if (minusFldCount > 0)
            {
                // In the aggregated form the filter follows group by as a having clause, so "
                // where Amount>0" becomes " having Amount>0". Every " where " in the text is
                // replaced.
                string havingRuleSpec = string.IsNullOrWhiteSpace(whereRuleSpec) ? "" : whereRuleSpec.Replace(" where ", " having ");
                biTable.DataView = "select " + DBWrapper.Top + fldStr + " from (" + calStr + ") as [TG] " + orderM + havingRuleSpec + mStr;
            }
            else
            {
                // In the plain form the filter stays a where clause placed before any group by.
                biTable.DataView = "select " + DBWrapper.Top + fldStr + " from (" + calStr + ") as [TG] " + whereRuleSpec + orderM + mStr;
            }

            // GetTable receives the table carrying the new DataView. Only a blank errMsg
            // afterwards lets the view be saved, and the text is returned even when saving is
            // skipped.
            GetTable(biTable, session, ref errMsg);
            if (string.IsNullOrWhiteSpace(errMsg))
            {
                Update(biTable);                
            }
            
            return biTable.DataView;
        }


    }
}
