/*
 * Renders a web page to a PNG file with the Windows Forms WebBrowser control. The calling thread
 * starts a single-threaded-apartment thread, which the control requires, and blocks on Join while
 * that thread does the work. The worker navigates and pumps messages until the page is loaded. It
 * then resizes the control to the full document and draws it into a bitmap saved at the path given
 * to the constructor. Errors on the worker are stored in a field and rethrown on the caller's
 * thread after Join.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace MiviBex.Common
{
    public class WebSnapshotsHelper
    {
        private System.Drawing.Bitmap _ThumbnailImage = null;
        private string _Url = "";
        private int _BrowserWidth = 0, _BrowserHeight = 0, _ThumbnailWidth = 0, _ThumbnailHeight = 0;
        private string _file1 = "";
        private Exception _RenderError = null;

        public static void GetWebSiteThumbnail(string Url, int BrowserWidth, int BrowserHeight, int ThumbnailWidth, int ThumbnailHeight, string file1)
        {
            WebSnapshotsHelper helper = new WebSnapshotsHelper(Url, BrowserWidth, BrowserHeight, ThumbnailWidth, ThumbnailHeight, file1);
            helper.GenerateWebSiteThumbnailImage();
        }

        public WebSnapshotsHelper(string Url, int BrowserWidth, int BrowserHeight, int ThumbnailWidth, int ThumbnailHeight, string file1)
        {
            _Url = Url;
            _BrowserHeight = BrowserHeight;
            _BrowserWidth = BrowserWidth;
            _ThumbnailHeight = ThumbnailHeight;
            _ThumbnailWidth = ThumbnailWidth;
            _file1 = file1;
        }

        public System.Drawing.Bitmap GenerateWebSiteThumbnailImage()
        {
            ThreadStart threadStart = new ThreadStart(RenderAndSaveSnapshot);

            Thread m_thread = new Thread(threadStart);
            m_thread.SetApartmentState(ApartmentState.STA);
            m_thread.Start();
            // Join blocks until RenderAndSaveSnapshot has returned, so the check below sees
            // whatever the worker recorded.
            m_thread.Join();
            // An exception on the worker thread would not reach this caller by itself, so it is
            // wrapped here as the inner exception.
            if (_RenderError != null)
                throw new InvalidOperationException("Snapshot rendering failed.", _RenderError);

            return _ThumbnailImage;
        }

        private void RenderAndSaveSnapshot()
        {
            int width = 1280, height = 2048;
            WebBrowser _WebBrowser = new WebBrowser();
            try
            {
            _WebBrowser.Width = width;
            _WebBrowser.Height = height;
            _WebBrowser.ScrollBarsEnabled = true;
            _WebBrowser.ScriptErrorsSuppressed = true;       //不弹出对话框
            _WebBrowser.AllowWebBrowserDrop = true;     //允许表单拖放
            _WebBrowser.IsWebBrowserContextMenuEnabled = true;    //开启右键菜单
            _WebBrowser.WebBrowserShortcutsEnabled = true;    //开启快捷键操作
            _WebBrowser.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(_WebBrowser_DocumentCompleted);
            _WebBrowser.Navigate(_Url);

            DateTime _LoadTime = DateTime.Now;
            // DoEvents pumps this thread's messages so navigation can advance. The loop leaves
            // only when at least 10 seconds have passed and the page also reports Complete: a page
            // done after 3 s still waits until 10 s, and one done at 15 s leaves at 15 s.
            while ((DateTime.Now - _LoadTime).TotalSeconds <= 10 || _WebBrowser.ReadyState != WebBrowserReadyState.Complete)
            {
                Application.DoEvents();
            }
            using (Graphics g = _WebBrowser.CreateGraphics())
            {
                // The scroll rectangle is the size of the whole document body, so after the resize
                // the bitmap covers the full page rather than the initial 1280 by 2048 view.
                var x = _WebBrowser.Document.Body.ScrollRectangle.Width;
                int y = _WebBrowser.Document.Body.ScrollRectangle.Height;
                _WebBrowser.Height = y;
                _WebBrowser.Width = x;
                using (Bitmap b = new Bitmap(x, y, g))
                {
                    System.Drawing.Rectangle area = new System.Drawing.Rectangle(0, 0, x, y);
                    _WebBrowser.DrawToBitmap(b, area);
                    b.Save(_file1, System.Drawing.Imaging.ImageFormat.Png);
                }
                Application.DoEvents();
            }
            }
            catch (Exception ex)
            {
                _RenderError = ex;
            }
            finally
            {
                // Runs on success and failure alike, so the control is always released on the
                // thread that created it.
                _WebBrowser.Dispose();
            }
        }

        private void _WebBrowser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
        }
    }
}
