using System;

using System.Xml.Serialization;
using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 报表/仪表板对象类
    /// </summary>
    public class ES_BIDashBoardModel
    {
        /// <summary>
        /// 报表ID
        /// </summary> 
        public int ObjId { get; set; }

        /// <summary>
        /// 报表名称
        /// </summary>
        public string BoardName { get; set; }

        /// <summary>
        /// 报表类型ID
        /// </summary>
        public int ClassId { get; set; }
        /// <summary>
        /// 报表模板类型
        /// </summary>
        public ES_TmpClassModel TmpClass { get; set; }
        /// <summary>
        /// 启用状态Y1开启,N1禁用
        /// </summary>
        public bool Status { get; set; }   
        /// <summary>
        /// 网页共享发布Y1开启,N1禁用
        /// </summary>
        public bool SharePublish { get; set; }  
        /// <summary>
        /// 网页共享发布地址
        /// </summary>
        public string SharePublishUrl { get; set; }  
        /// <summary>
        /// 网页共享发布密码
        /// </summary>
        public string SharePwd { get; set; } 
        /// <summary>
        /// 网页共享发布失效时间
        /// </summary>
        public DateTime ShareExpDate { get; set; }   
        /// <summary>
        /// 在线报表启用Y1开启,N1禁用
        /// </summary>
        public bool OnlinePublish { get; set; }  
        /// <summary>
        /// 在线报表刷新时间
        /// </summary>
        public int OnlineRefreshSpan { get; set; }  
        /// <summary>
        /// 快照报表发布启用Y1开启,N1禁用
        /// </summary>
        public bool ReportPublish { get; set; }  
        /// <summary>
        /// 报表创建者
        /// </summary>
        public string CreateUser { get; set; }   
        /// <summary>
        /// 创建时间
        /// </summary>
        public DateTime CreateTime { get; set; }   
        /// <summary>
        /// 用户ID
        /// </summary>
        public int CreateUserId { get; set; }   
        /// <summary>
        /// 仪表板主题
        /// </summary>
        public int ThemeId { get; set; }   
        /// <summary>
        /// 报表序号
        /// </summary>
        public int BoOrdNum { get; set; }   
    }
}
