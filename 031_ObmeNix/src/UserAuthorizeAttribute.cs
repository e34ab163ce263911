/*
 * Decides on each request whether the session may run the routed controller action. It combines
 * the login roles in the session's connInfo with the rules in StateManager.AuthList, and redirects
 * to Login/Login when access is denied. An action with no matching rule is allowed.
 */
using ESWeb10.ESWeb10;
using System.Collections.Generic;
using System.Linq;
using System.Web.Mvc;
using System.Web.Routing;

public class UserAuthorizeAttribute : AuthorizeAttribute
{
    public override void OnAuthorization(AuthorizationContext filterContext)
    {
        bool isAuth = true;
        CESTypeConnState state;
        try
        {
            state = ((connInfo)filterContext.HttpContext.Session["connInfo"]).m_stateForEsCore3;
        }
        catch
        {
            // A missing or wrongly typed session entry falls back to a new state instead of
            // failing.
            state = new CESTypeConnState();
        }
        
        bool isAdmin = state.loginInfo.isAdmin;
        bool isDesigner = state.loginInfo.isDesigner;
        
        string sController = filterContext.RouteData.Values["controller"].ToString();
        string sAction = filterContext.RouteData.Values["action"].ToString();
        
        List<ObmeNix.Models.AuthInfo> authList = ObmeNix.Models.StateManager.AuthList;
        // If several rules match, the last one decides. A rule needing auth admits admins per
        // Auth_IsAdmin, otherwise designers per Auth_IsDesigner, and refuses everyone else.
        foreach(ObmeNix.Models.AuthInfo authItem in authList.Where(authItem => ((authItem.Controller == sController) && (authItem.Action == sAction))))
        {
            if(!authItem.NeedAuth)
                isAuth = true;
            else
            {
                isAuth = false;
                if (isAdmin)
                    isAuth = authItem.Auth_IsAdmin;
                else if (isDesigner)
                    isAuth = authItem.Auth_IsDesigner;
            }
        }
        
        if(!isAuth)
        {
            filterContext.Result = new RedirectToRouteResult(
                new RouteValueDictionary { { "controller", "Login" }, { "action", "Login" } }
                );
        }
    }
}
