/*
 * Loads every department from an ESDeptRepo into a dictionary keyed by Id. Only the connecting
 * constructor connects the repository, so that one must be used before GetAll; err shows the
 * repository's last error.
 */
using System.Collections.Generic;

namespace EsWeb.Models
{
    public class ESDepts : Dictionary<int, ESDept>
    {
        public CESError err { get { return m_oRepository.ErrInfo; } }
        private CESTypeConnState m_oConnState;
        private ESDeptRepo m_oRepository = new ESDeptRepo();

        public ESDepts() { }

        public ESDepts(CESTypeConnState st)
        {
            m_oConnState = st;
            m_oRepository.Connect(st);
        }

        public void GetAll()
        {
            Clear();
            var data = m_oRepository.GetList(-1);
            for (int i = 0; i < data.Count; i++)
            {
                // Dictionary.Add throws on a repeated Id, so the loaded list must hold unique Ids.
                Add(data[i].Id, data[i]);
            }
        }
    }
}
