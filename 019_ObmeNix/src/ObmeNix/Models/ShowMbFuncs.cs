/*
 * Loads all template classes and a page's form-module list through two repositories, then builds
 * two JSON tree strings by hand for display. Only the constructor that takes a connection state
 * creates the repositories, so Init needs an object built that way. Init fills the class list
 * before either tree is built, because both trees are read from that list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using ObmeNix.Controllers;

namespace ObmeNix.Models
{
  public class ShowMbFuncs : ESBaseObj
  {
      public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
    MbFuncInfoRepository m_oMbFuncInfoRep;

    ESTmpClassRepo m_oTmpClass;

    List<MbFuncInfo> m_oListMbFuncInfo;
    ESTmpClasss m_oListTmpClass;

    string m_sMbFuncClass, m_sTemplateClass;

    public ShowMbFuncs() {
      m_oListMbFuncInfo = new List<MbFuncInfo>();
      m_oListTmpClass = new ESTmpClasss();

      m_sMbFuncClass = "";
      m_sTemplateClass = "";
    }

    public ShowMbFuncs(CESTypeConnState st)
    {
      m_oListMbFuncInfo = new List<MbFuncInfo>();
      m_oListTmpClass = new ESTmpClasss();

      m_sMbFuncClass = "";
      m_sTemplateClass = "";

      m_oMbFuncInfoRep = new MbFuncInfoRepository(st);

      m_oTmpClass=new ESTmpClassRepo();
      m_oTmpClass.Connect( st,"", "");
    }

    public List<MbFuncInfo> ListMbFuncInfo { get { return m_oListMbFuncInfo; } }

    

    public string MbFuncClassJsonString { get { return m_sMbFuncClass; } }

    public string TemplateClassJsonString { get { return m_sTemplateClass; } }

    /// <summary>
    /// 任务表ID
    /// </summary>
    public bool Init(int mpId) {
      // Clears errors left by an earlier call, so a successful Init reports none.
      base.ErrInfo.Reset();

      // 所有模板分类
      m_oListTmpClass = m_oTmpClass.GetAll(0);
      // 模板分类的树结构。根部的模板
      m_sTemplateClass = _GetTmpClassJsonString(0, false);

      // mp的表单模块列表
      m_oListMbFuncInfo = m_oMbFuncInfoRep.GetList(mpId);
      // A null list means the repository failed. Its error is copied, and an empty list replaces
      // null so that ListMbFuncInfo stays usable. MbFuncClassJsonString keeps its previous value.
      if (m_oListMbFuncInfo == null)
      {
        SetErr(m_oMbFuncInfoRep.ErrInfo);

        m_oListMbFuncInfo = new List<MbFuncInfo>();
        return false;
      }

      // An empty module list counts as success, but the module tree string is not rebuilt.
      if (m_oListMbFuncInfo.Count() == 0) {
        return true;
      }


      // mp的表单模块列表树结构。根部的模板
      m_sMbFuncClass = _GetTmpClassJsonString(0, true);
      return true;
    }

    /// <summary>
    /// Emits one object for each class whose SuperId equals superId, separated by commas, and
    /// recurses for children. Only the root call wraps the result in brackets, e.g.
    /// [{"name":"A","id":1,"path":"p1p","children":[{...id 2...}]}].
    /// </summary>
    string _GetTmpClassJsonString(int superId, bool forMbfunc = true) {
      string strReturn = "", sEnd;

      IEnumerable<ESTmpClass> query = from item in m_oListTmpClass where item.SuperId == superId select item;

      strReturn = "";
      if (superId == 0)
      {
        strReturn = "[";
      }

      foreach (ESTmpClass item in query) {
        if (forMbfunc) {
          // In module mode, a class is kept only when some module's Path contains "p"+ClassId+"p".
          // For ClassId 12 that means "p12p". A class that is skipped also drops its whole
          // subtree.
          if (!m_oListMbFuncInfo.Exists(x => x.Path.Contains("p"+item.ClassId +"p"))) {
            continue;
          }
        }

        strReturn += "{\"name\":\"" + item.ClassName 
                          + "\", \"id\":" + item.ClassId 
                          + ", \"path\": \"" + item.Path + "\"";

        sEnd = _GetTmpClassJsonString(item.ClassId, forMbfunc);
        if (sEnd != "")
        {
          strReturn += ",\"children\":[" + sEnd + "]";
        }

        strReturn += "},";
      }

      // Removes the trailing comma. At the root with no kept classes, the string is just "[", so
      // this leaves "" and no "]" is added.
      if (strReturn != "") {
        strReturn = strReturn.Substring(0, strReturn.Length - 1);
      }

      if (superId == 0 && strReturn != "")
      {
        strReturn += "]";
      }
      return strReturn;
    }

  }
}
