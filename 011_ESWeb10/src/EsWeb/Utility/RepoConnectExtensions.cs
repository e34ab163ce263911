using System.Web;

namespace EsWeb.Utility
{
    /// <summary>A repository connected with the connection of the request's session (the site's own database, or another
    /// one such as ESSystem, where the global departments and users are managed).</summary>
    public static class RepoConnectExtensions
    {
        public static void ConnectToAuth(this BOSet repo, string otherDB = "")
        {
            repo.Connect(new HttpSessionStateWrapper(HttpContext.Current.Session).GetConnInfo().m_stateForEsCore3, otherDB);
        }

        public static void ConnectToGlobalAuth(this BOSet repo)
        {
            repo.ConnectToAuth("ESSystem");
        }
    }
}
