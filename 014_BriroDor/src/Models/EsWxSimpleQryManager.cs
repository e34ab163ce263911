using System;
using System.Linq;

namespace BriroDor.Models
{
    public static class EsWxSimpleQryManager
    {
        private static CESError LastError = new CESError();
        public static CESError Err
        {
            get { return LastError; }
        }

        /// <summary>
        /// The users of the application who may design (administrators included); null on an error.
        /// </summary>
        public static ESUsers GetDesigners(CESTypeConnState st)
        {
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(st);
            ESUsers users = repo.GetAllDesigner(0, 0, 0);
            if (users == null)
            {
                LastError.SetError(repo.ErrNumber, repo.ErrDescription);
            }
            return users;
        }
    }
}
