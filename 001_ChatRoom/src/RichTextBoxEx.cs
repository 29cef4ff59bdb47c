using System;
using System.Drawing;
using System.Data;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;


namespace ChatRoom
{
    class RichTextBoxEx : TextboxEmoji
        {
           
            #region "features scrolling"
            #region "extern methods"
            [DllImport("user32.dll")]
            private static extern bool GetScrollRange(IntPtr hWnd, int nBar, ref int lpMinPos, ref int lpMaxPos);

            [DllImport("user32.dll")]
            private static extern IntPtr SendMessage(IntPtr hWnd, int wMsg, int wParam, ref Point lParam);

            [DllImport("user32.dll")]
            private static extern IntPtr SendMessage(IntPtr hWnd, int wMsg, int wParam, IntPtr lParam);
            #endregion

            #region "constants"
            private const int WM_VSCROLL = 0x115;
            private const int WM_MOUSEWHEEL = 0x020A;

            private const int WM_USER = 0x400;
            private const int SB_VERT = 1;
            private const int EM_SETSCROLLPOS = WM_USER + 222;
            private const int EM_GETSCROLLPOS = WM_USER + 221;
            private const int WM_SETREDRAW = 11;
            private const int EM_GETEVENTMASK = WM_USER + 59;
            private const int EM_SETEVENTMASK = WM_USER + 69;
            #endregion

            #region "fields"
            private Point _ScrollPoint;
            private bool _Painting;
            private IntPtr _EventMask;
            private int _SuspendIndex;
            private int _SuspendLength;
            private IntPtr OldEventMask;
        private int SB_PAGEBOTTOM;

        #endregion

        #region "Public "

        /// <summary>initializes the control</summary>
        public RichTextBoxEx()
            {
                this._Painting = true;
                this._SuspendIndex = 0;
                this._SuspendLength = 0;
            SB_PAGEBOTTOM = 7;
        }

            /// <summary>occurs when the contents of the textbox are scrolled to the bottom</summary>
            public event EventHandler ScrolledToBottom;

            /// <summary>prevents the contents of the textbox from being updated</summary>
            public void SuspendPainting()
            {
                if (this._Painting)
                {
                    this._SuspendIndex = this.SelectionStart;
                    this._SuspendLength = this.SelectionLength;
                    SendMessage(this.Handle, EM_GETSCROLLPOS, 0, ref this._ScrollPoint);
                    SendMessage(this.Handle, WM_SETREDRAW, 0, IntPtr.Zero);
                    this._EventMask = SendMessage(this.Handle, EM_GETEVENTMASK, 0, IntPtr.Zero);
                    this._Painting = false;
                }
            }

            /// <summary>allows the contents of the textbox to be updated</summary>
            public void ResumePainting()
            {
                if (!this._Painting)
                {
                    this.SelectionStart = this._SuspendIndex;
                    this.SelectionLength = this._SuspendLength;
                    SendMessage(this.Handle, EM_SETSCROLLPOS, 0, ref this._ScrollPoint);
                    SendMessage(this.Handle, EM_SETEVENTMASK, 0, this._EventMask);
                    SendMessage(this.Handle, WM_SETREDRAW, 1, IntPtr.Zero);
                    this._Painting = true;
                    this.Invalidate();
                }
            }

            /// <summary>determines if the textbox is at the maximum scroll position</summary>
            public bool IsAtMaxScroll()
            {
                if (this.VisibleRange.End == this.Range.End)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }

            protected virtual void OnScrolledToBottom(EventArgs e)
            {
                EventHandler handler = this.ScrolledToBottom;
                if (handler != null)
                    handler(this, e);
            }
            #endregion

            #region "Private"
            protected override void OnKeyUp(KeyEventArgs e)
            {
                if (IsAtMaxScroll())
                    this.OnScrolledToBottom(EventArgs.Empty);
                base.OnKeyUp(e);
            }

            protected override void WndProc(ref Message m)
            {
                if (m.Msg == WM_VSCROLL || m.Msg == WM_MOUSEWHEEL)
                    if (IsAtMaxScroll())
                        this.OnScrolledToBottom(EventArgs.Empty);
                base.WndProc(ref m);
            }
            #endregion
            #endregion

        public void BeginUpdate()
        {
            SendMessage(this.Handle, WM_SETREDRAW, 0, IntPtr.Zero);
            // Stop redrawing:
            OldEventMask = SendMessage(this.Handle, EM_SETEVENTMASK, 0, IntPtr.Zero);
            // Stop sending of events:
        }

        public void EndUpdate()
        {
            SendMessage(this.Handle, WM_SETREDRAW, 1, IntPtr.Zero);
            // turn on redrawing
            SendMessage(this.Handle, EM_SETEVENTMASK, 0, OldEventMask);
            // turn on events
        }

        public void oldScrollToEnd()
        {
            SendMessage(this.Handle, WM_VSCROLL, SB_PAGEBOTTOM, IntPtr.Zero);
        }

        private Font _SelectionFont;

        public Font SelectionFont
        {
            get
            {
                return _SelectionFont;
            }
            set
            {
                _SelectionFont = value;
            }
        }


        public void EnableAutoDragDrop()
        {
        }

        public void ScrollToCaret()
        {
        }
    }
}
