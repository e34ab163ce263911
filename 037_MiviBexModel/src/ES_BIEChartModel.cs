/*
 * Three strings for chart output, AsixName, Series and Data, each starting empty rather than null.
 */
namespace MiviBex.Model
{
    public class ES_BIEChartModel
    {
        public string AsixName ="";
        public string Series="";
        public string Data="";
    }
}
