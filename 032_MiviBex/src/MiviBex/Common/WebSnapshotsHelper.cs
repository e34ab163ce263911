/*
 * Renders a web page with the WinForms WebBrowser control and saves the full page as a PNG file.
 * The constructor stores the request; running it starts a separate STA thread, because the browser
 * control needs a single-threaded apartment, and blocks until that thread ends. On that thread the
 * browser navigates and messages are pumped until the page reports Complete or ten seconds pass.
 * The control is then resized to the page body's scroll size, drawn into a bitmap and written to
 * the given path.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace MiviBex.Common
{
    public class WebSnapshotsHelper
    {
        Bitmap m_Bitmap;
        string m_Url;
        int m_BrowserWidth;
        int m_BrowserHeight;
        int m_ThumbnailWidth;
        int m_ThumbnailHeight;

        /// <summary>
        /// Path the PNG is written to.
        /// </summary>
        string m_File1;


        public WebSnapshotsHelper(string Url,
            int BrowserWidth, int BrowserHeight,
            int ThumbnailWidth, int ThumbnailHeight, string file1)
        {
            m_Url = Url;
            m_BrowserHeight = BrowserHeight;
            m_BrowserWidth = BrowserWidth;
            m_ThumbnailWidth = ThumbnailWidth;
            m_ThumbnailHeight = ThumbnailHeight;

            m_File1 = file1;
        }

        public static void GetWebSiteThumbnail(string Url, 
            int BrowserWidth, int BrowserHeight, 
            int ThumbnailWidth, int ThumbnailHeight, string file1)
        {
            WebSnapshotsHelper tv_wst = new WebSnapshotsHelper(Url, BrowserWidth, BrowserHeight, ThumbnailWidth, ThumbnailHeight, file1);
            // The bitmap returned by the instance method is discarded; the result of this call is
            // the saved file.
            tv_wst.GenerateWebSiteThumbnailImage();
        }

        public Bitmap GenerateWebSiteThumbnailImage()
        {
            Thread m_thread = new Thread(_GenerateWebSiteThumbnailImage);
            m_thread.SetApartmentState(ApartmentState.STA);
            m_thread.Start();
            // Join makes the call synchronous, so m_Bitmap is read only after the worker thread
            // has finished.
            m_thread.Join();

            return m_Bitmap;
        }

        private void _GenerateWebSiteThumbnailImage()
        {
            const int BROWSER_WIDTH = 1280; //网页浏览器的屏幕宽度(窗体)
            const int BROWSER_HEIGHT = 2048;

            WebBrowser tv_web = new WebBrowser();
            tv_web.Width = BROWSER_WIDTH;
            tv_web.Height = BROWSER_HEIGHT;
            tv_web.ScrollBarsEnabled = true;
            tv_web.ScriptErrorsSuppressed = true;
            tv_web.AllowWebBrowserDrop = true;
            tv_web.IsWebBrowserContextMenuEnabled = true;
            tv_web.WebBrowserShortcutsEnabled = true;
            tv_web.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(WebBrowser_DocumentCompleted);
            tv_web.Navigate(m_Url);

            DateTime d1 = DateTime.Now;
            // DoEvents pumps this thread's messages so that navigation can progress while the loop
            // waits.
            while ((DateTime.Now - d1).TotalSeconds <= 10 && tv_web.ReadyState != WebBrowserReadyState.Complete)
            {//最多等10秒
                System.Windows.Forms.Application.DoEvents();
            }

            // A page that did not load in time may have no document or body; in that case nothing
            // is saved and no exception is raised.
            if (tv_web.Document == null || tv_web.Document.Body == null)
            {
                tv_web.Dispose();
                return;
            }

            using (Graphics graphic = tv_web.CreateGraphics())
            {
                int tv_width = tv_web.Document.Body.ScrollRectangle.Width;
                int tv_height = tv_web.Document.Body.ScrollRectangle.Height;

                // Resizing the control to the body's scroll size lets DrawToBitmap capture the
                // whole page rather than only the 1280x2048 view.
                tv_web.Height = tv_height;
                tv_web.Width = tv_width;

                using (Bitmap tv_bmp = new Bitmap(tv_width, tv_height, graphic))
                {
                    Rectangle tv_rect = new Rectangle(0, 0, tv_width, tv_height);
                    tv_web.DrawToBitmap(tv_bmp, tv_rect);

                    tv_bmp.Save(m_File1, System.Drawing.Imaging.ImageFormat.Png);
                }

                System.Windows.Forms.Application.DoEvents();
            }

            tv_web.Dispose();

        }

        private void WebBrowser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            
        }



    }
}
