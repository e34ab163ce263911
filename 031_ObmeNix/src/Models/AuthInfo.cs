/*
 * Describes one controller and action pair: whether it requires authentication, and whether it is
 * limited to administrators or designers. The properties are plain get/set wrappers over private
 * fields, with no checks.
 */
using System;
using System.Web;

namespace ObmeNix.Models
{
    public class AuthInfo
    {
        /// <summary>
        /// Leaves Controller and Action null and all three flags false until they are set.
        /// </summary>
        public AuthInfo()
        {
        }

        /// <summary>
        /// Arguments are assigned in order to the five properties. The two trailing booleans have
        /// the same type, so swapping them at a call site would swap the admin and designer flags
        /// without any error.
        /// </summary>
        public AuthInfo(string controller, string action, bool needAuth, bool auth_isAdmin, bool auth_isDesigner)
        {
            this.Controller = controller;
            this.Action = action;
            this.NeedAuth = needAuth;
            this.Auth_IsAdmin = auth_isAdmin;
            this.Auth_IsDesigner = auth_isDesigner;
        }

        private string _controller;
        public string Controller
        {
            get
            {
                return _controller;
            }
            set
            {
                _controller = value;
            }
        }

        private string _action;
        public string Action
        {
            get
            {
                return _action;
            }
            set
            {
                _action = value;
            }
        }

        private bool _needAuth;
        public bool NeedAuth
        {
            get
            {
                return _needAuth;
            }
            set
            {
                _needAuth = value;
            }
        }

        private bool _authIsAdmin;
        public bool Auth_IsAdmin
        {
            get
            {
                return _authIsAdmin;
            }
            set
            {
                _authIsAdmin = value;
            }
        }

        private bool _authIsDesigner;
        public bool Auth_IsDesigner
        {
            get
            {
                return _authIsDesigner;
            }
            set
            {
                _authIsDesigner = value;
            }
        }
    }
}
