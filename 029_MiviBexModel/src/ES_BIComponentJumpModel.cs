/*
 * Holds one jump setting of a component: the source CId and FilterCId, plus the target component
 * DesCId on board DesBoardId, with DesBoardName carried alongside.
 */
namespace MiviBex.Model
{
    public class ES_BIComponentJumpModel
    {
        public int CId
        {
            get;
            set;
        }
        public int FilterCId
        {
            get;
            set;
        }
        public int DesCId
        {
            get;
            set;
        }
        public int DesBoardId
        {
            get;
            set;
        }
        public string DesBoardName
        {
            get;
            set;
        }
    }
}
