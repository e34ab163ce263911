/*
 * Two plain holders. Ad describes an advertisement entry with a title, style, description, image,
 * link and view count. LoginType describes a server endpoint with a port, an application name and
 * a types string. Neither class has any logic.
 */
using System;
using ESBasic.Helpers;
using System.Data.Common;
using ESBasic;

namespace ESSmn3 
{
    public class Ad
    {
        /// <summary>
        /// The Type property reads and writes this advisementId field, and no property exposes the
        /// field under its own name.
        /// </summary>
        private int advisementId;

        public int Type
        {
            get { return advisementId; }
            set { advisementId = value; }
        }
        private string title;

        public string Title
        {
            get { return title; }
            set { title = value; }
        }
        private string titleStyle;

        public string TitleStyle
        {
            get { return titleStyle; }
            set { titleStyle = value; }
        }
        private string desc;

        public string Desc
        {
            get { return desc; }
            set { desc = value; }
        }
        private string img;

        public string Img
        {
            get { return img; }
            set { img = value; }
        }
        private string link;

        public string Link
        {
            get { return link; }
            set { link = value; }
        }
        /// <summary>
        /// View is a plain int, and this class never changes it by itself.
        /// </summary>
        private int view;

        public int View
        {
            get { return view; }
            set { view = value; }
        }
    }

    
    public class LoginType
    {
        private string server;
        private int port;
        private string appName;
        /// <summary>
        /// Types is one string, and any list it may hold is not split or checked here.
        /// </summary>
        private string types;

        public string Server
        {
            get { return server; }
            set { server = value; }
        }
        public int Port
        {
            get { return port; }
            set { port = value; }
        }
        public string AppName
        {
            get { return appName; }
            set { appName = value; }
        }
        public string Types
        {
            get { return types; }
            set { types = value; }
        }
    }
}
