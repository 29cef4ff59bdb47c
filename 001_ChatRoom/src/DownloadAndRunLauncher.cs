using System;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Net;
using System.IO;
using System.Runtime.InteropServices;

namespace ChatRoom
{
    public class DownloadAndRunLauncher
    {

        #region "Vars"
        private IntPtr _ParenthWnd;
        private readonly IntPtr HWND_TOPMOST;

        private const int SWP_NOMOVE = 0x2;
        private const int SWP_NOSIZE = 1;
        private const int FLAGS = (SWP_NOMOVE | SWP_NOSIZE);

        public enum WindowLongFlags : int
        {
            GWL_EXSTYLE = -20,
            GWLP_HINSTANCE = -6,
            GWLP_HWNDPARENT = -8,
            GWL_ID = -12,
            GWL_STYLE = -16,
            GWL_USERDATA = -21,
            GWL_WNDPROC = -4,
            DWLP_USER = 0x8,
            DWLP_MSGRESULT = 0x0,
            DWLP_DLGPROC = 0x4
        }

        #endregion

        public DownloadAndRunLauncher()
        {
            this.HWND_TOPMOST = new IntPtr(-1);
        }

        public void MyDownloadFile(string url, string outputFilePath)
        {
            const int BUFFER_SIZE = 16 * 1024 * 100;
            using (var fileStream = File.Create(outputFilePath, BUFFER_SIZE))
            {
                var request = WebRequest.Create(url);
                using (var responseStream = request.GetResponse())
                {
                    using (var stream = responseStream.GetResponseStream())
                    {
                        var buffer = new byte[BUFFER_SIZE];
                        int bytesRead;
                        var totalBytesRead = 0;
                        do
                        {
                            bytesRead = stream.Read(buffer, 0, BUFFER_SIZE);
                            fileStream.Write(buffer, 0, bytesRead);
                            totalBytesRead += bytesRead;
                        } while (bytesRead > 0);
                        fileStream.Flush();
                    }
                }
            }
        }

        /// <summary>
        /// Methode zum herunterladen und öffnen einer Datei
        /// </summary>
        /// <param name="URL">Pfad zur Datei</param>
        /// <param name="hwnd">hwnd Pointer, für den erzeugten Teamviewer</param>
        public void DownloadAndRun(string URL, IntPtr hwnd)
        {
            _ParenthWnd = hwnd;
            Thread MyThread;
            MyThread = new Thread(DoDownloadAndRun);
            MyThread.IsBackground = true;
            MyThread.Start(URL);
        }

        public void DoDownloadAndRun(object URLObj)
        {
            WebClientWithoutTimeout Wclient = new WebClientWithoutTimeout(120000);
            System.Net.Cache.RequestCachePolicy reqCachePol = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.BypassCache);
            string URL = Conversions.ToString(URLObj);
            string FileName = Path.GetFileName(URL);
            try
            {
                MyDownloadFile(URL, FileName);
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(FileName + " could not be downloaded. Please try again later.");
                return;
            }

            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo
            {
                FileName = FileName,
            });

            clshWndSendMessage sendMessage = new clshWndSendMessage();
            Collection AllWindows = new Collection();
            bool request_switch = false;

            // Teamviewer fenster suchen und zum Fenster handle einen HWND Pointer erzeugen
            // die enumeration windows werden für die ChildWindows des Teamviewers benötigt
            // ist das ChildWindow gefunden, dann wird es mit dem Elternfenster verbunden
            for (int i = 1; i <= 10; i++)
            {
                AllWindows = sendMessage.FindParentWindow("TeamViewer", 0, "#32770", 1, 0);
                if (AllWindows.Count > 0)
                {
                    for (int j = 1, loopTo = AllWindows.Count; j <= loopTo; j++)
                    {
                            clshWndSendMessage.WindowDetails win = (clshWndSendMessage.WindowDetails)AllWindows[j];
                            var hwnd = win.hWnd;

                            if (Operators.CompareString(win.ClassName, "#32770", false) == 0)
                            {
                                request_switch = true;
                                SetWindowLong(hwnd, WindowLongFlags.GWLP_HWNDPARENT, _ParenthWnd);
                                SetWindowPos(hwnd, HWND_TOPMOST, 0, 0, 0, 0, FLAGS);
                                Console.WriteLine("Teamviewer: " + i);
                            }
                    }
                }
                if (request_switch == true)
                {
                    break;
                }
                else
                {
                    System.Threading.Thread.Sleep(1000);
                }
            }
        }

        [DllImport("user32.dll", SetLastError = true)]
        static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int X, int Y, int cx, int cy,
           int uFlags);

        [DllImport("user32.dll", SetLastError = true)]
        static extern bool BringWindowToTop(IntPtr hwnd);

        [DllImport("user32.dll")]
        static extern int SetWindowLong(IntPtr hWnd, [MarshalAs(UnmanagedType.I4)]      WindowLongFlags nIndex,
                       IntPtr dwNewLong);

        public class WebClientWithoutTimeout : WebClient
        {
            private int _Timeout;
            public WebClientWithoutTimeout(int timeoutMilliseconds)
            {
                _Timeout = timeoutMilliseconds;
            }
            protected override System.Net.WebRequest GetWebRequest(Uri address)
            {
                WebRequest oWebReq = base.GetWebRequest(address);
                oWebReq.Timeout = _Timeout;
                return oWebReq;
            }
        }
    }
}
