/*
 * Plain data holders for page print settings: PrintPageModel gathers layout, margin,
 * header/footer, paper and watermark options as public fields, and FillGridMode describes one
 * entry of its FillGrid list. Neither type has behavior of its own.
 */
using EsWeb.Utility;
using System;
using System.Collections.Generic;
using System.Web;

namespace EsWeb.Utility
{
    public class PrintPageModel
    {
        public string m_sFldIds = "";
        public int Orientation;
        public string PrintFlds = "";
        /// <summary>
        /// Unlike the other string fields here, this one defaults to a non-empty value, "2".
        /// </summary>
        public string NotPrintArea = "2";
        public string m_sFldsNotPrint = "";
        public string FldsNotPrint = "";
        public string FitToPagesWide = "";
        public string FitToPagesTall = "";
        /// <summary>
        /// 页面设置
        /// </summary>
        public string Zoom = "";
        /// <summary>
        /// The margin, header and footer strings have no initializer, so they are null until set,
        /// not empty.
        /// </summary>
        public string MarginL;
        public string MarginT;
        public string MarginR;
        public string MarginB;
        public bool IgnoreColor;
        public string Header;
        public string Footer;
        public bool FooterFixed;
        public bool RptFooterFixed = false;
        public string WebHeader;
        public string WebFooter;
        public bool Overprint;
        public bool RefreshHeight = false;
        public bool ZoomType = false;
        public bool SelPaper;
        public int PaperNo;
        public bool optUnit_0 = false;
        public string PaperName = "";
        public string PaperSize = "";
        /// <summary>
        /// Defaults to "3" rather than empty.
        /// </summary>
        public string PaperSizeUnit = "3";
        public string PaperWidth = "";
        public String PaperHeight = "";
        public int optWaterMarking = 0;

        /// <summary>
        /// Neither WaterMark nor FillGrid is created here, so both stay null until a caller assigns
        /// them.
        /// </summary>
        public PostWaterMark WaterMark;

        public List<FillGridMode> FillGrid;
    }

    public class FillGridMode
    {
        public string ExpType;
        public string Address;
        public string Exp;
        public string Display;
    }
}
