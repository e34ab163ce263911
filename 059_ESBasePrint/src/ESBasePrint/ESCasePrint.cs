/*
 * Collects a print job's XML inputs, sheet index and options, and drives a PageExporter and a
 * PageRenderer that share one PrintSettings instance. KickOff pushes the inputs and the stored
 * accessor into the exporter and generates content for the App index. It then gives the renderer
 * the exporter's page count and the page range taken from Options. PrintPage renders through the
 * renderer and returns its bitmap list. Dpi is not stored here but read and written directly on
 * the renderer.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Drawing;
using System.Drawing.Printing;


namespace ESBasePrint
{
    public class ESCasePrint
    {

        private IDBAccessor _dbGlobal;
        private PrintSettings _tpGlobal;
        private PageRenderer _plGlobal;
        private PageExporter _msGlobal;

        private int _app = 0;
        public int App
        {
            get { return this._app; }
            set { this._app = value; }
        }
        public int Dpi
        {
            get { return this._plGlobal.dpi; }
            set { this._plGlobal.dpi = value; }
        }
        private string _tpXml;
        public string TpXml
        {
            get { return this._tpXml; }
            set { this._tpXml = value; }
        }
        private string _rcXml;
        public string RcXml
        {
            get { return this._rcXml; }
            set { this._rcXml = value; }
        }
        private string _propXml;
        public string PropXml
        {
            get { return this._propXml; }
            set { this._propXml = value; }
        }
        private string _opstackXml;
        public string OpStackXml
        {
            get { return this._opstackXml; }
            set { this._opstackXml = value; }
        }
        private string _shapeXml;
        public string ShapeXml
        {
            get { return this._shapeXml; }
            set { this._shapeXml = value; }
        }
        private string _options = "";
        public string Options
        {
            get { return this._options; }
            // Only the text before the first '|' is kept, so "1-3|extra" stores "1-3", and a value
            // without '|' is stored whole. A null value throws when Split is called.
            set { 
                string[] buf = value.Split('|');
                this._options = buf[0]; 
            }
        }
        public ESCasePrint()
        {
            // The exporter and renderer get the same settings object, so settings changed through
            // one are the ones the other sees.
            this._tpGlobal = new PrintSettings();
            this._msGlobal = new PageExporter(this._tpGlobal);
            this._plGlobal = new PageRenderer(this._tpGlobal);
        }
        public void ConnectLocal(string key = "_ESPrint")
        {
            // Stores null when the factory fails, and KickOff passes that null on to both the
            // renderer and the exporter.
            this._dbGlobal = AccessorFactory.CreateLocalAccessor(key);
        }
        public bool KickOff()
        {
            try
            {
                this._plGlobal.SetDatabase(this._dbGlobal);

                this._msGlobal.SheetIndex = this.App;
                this._msGlobal.TemplateXml = this.TpXml;
                this._msGlobal.StylesXml = this.RcXml;
                this._msGlobal.ContentXml = this.PropXml;
                this._msGlobal.LayoutXml = this.ShapeXml;
                // The op stack XML is used as FontXml here, and the option text as the PageRange below.
                this._msGlobal.FontXml = this.OpStackXml;
                this._msGlobal.SetDatabase(this._dbGlobal);
                this._msGlobal.Generate(this.App);
                // The renderer's page limit comes from what Generate produced, so it has to be
                // read after Generate.
                this._plGlobal.MaxPage = this._msGlobal.GetPageCount();
                this._plGlobal.PageRange = this._options;
                this._plGlobal.ResetPage();

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        public List<Bitmap> PrintPage()
        {
            this._plGlobal.RenderAll();
            return this._plGlobal.Pages;
        }        
    }
}
