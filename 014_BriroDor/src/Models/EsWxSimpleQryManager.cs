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
            ESUsers all = repo.GetAll();
            if (all == null)
            {
                LastError.SetError(repo.ErrNumber, repo.ErrDescription);
                return null;
            }
            ESUsers users = new ESUsers();
            foreach (ESUser u in all.Where(u => u.IsDesigner))
            {
                users.Add(u.Login.ToLower(), u, u.Id);
            }
            return users;
        }
    }
}
