/*
 * Checks the wrappers around user32 system menus, window flashing and rich edit painting. Each
 * test creates real window handles, calls the wrapper, then makes user32 calls of its own to read
 * back what the wrapper changed.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Xunit;

namespace ChatRoom.Tests
{
    /// <summary>
    /// The classes that call user32, against the stand-in, which the tests also call to see what
    /// reached it.
    /// </summary>
    public class Win32Tests
    {
        /// <summary>
        /// Laid out as user32's FLASHWINFO; cbSize has to be set to the marshalled size before the
        /// call.
        /// </summary>
        struct FLASHWINFO
        {
            public int cbSize;
            public IntPtr Handle;
            public int dwFlags;
            public int uCount;
            public int dwTimeout;
        }

        [DllImport("user32.dll")]
        static extern int FlashWindowEx(ref FLASHWINFO info);

        [DllImport("user32.dll")]
        static extern IntPtr SendMessage(IntPtr hWnd, int msg, int wParam, ref Point lParam);

        [DllImport("user32.dll")]
        static extern IntPtr SendMessage(IntPtr hWnd, int msg, int wParam, IntPtr lParam);

        /// <summary>
        /// Rich edit messages counted up from WM_USER (0x400).
        /// </summary>
        const int EM_GETEVENTMASK = 0x400 + 59, EM_SETEVENTMASK = 0x400 + 69, EM_GETSCROLLPOS = 0x400 + 221, EM_SETSCROLLPOS = 0x400 + 222;

        [Fact]
        public void SystemMenuItemsAreAddedAndRemovedById()
        {
            using (Form form = new Form())
            using (Form other = new Form())
            {
                clsSystemMenu menus = new clsSystemMenu();
                int menu = menus.GetSysMenuHandle(form.Handle.ToInt32());
                Assert.NotEqual(0, menu);
                Assert.NotEqual(menu, menus.GetSysMenuHandle(other.Handle.ToInt32()));
                Assert.NotEqual(0, menus.AppendSeparator(menu));
                Assert.NotEqual(0, menus.AppendSysMenu(menu, 1000, "About"));
                Assert.NotEqual(0, menus.RemoveSysMenu(menu, 1000));
                // Item 1000 is gone after the first removal, so a second removal returns 0, as
                // does an id never added.
                Assert.Equal(0, menus.RemoveSysMenu(menu, 1000));
                Assert.Equal(0, menus.RemoveSysMenu(menu, 1001));
            }
        }

        [Fact]
        public void AlertFlashesAndStops()
        {
            using (Form form = new Form())
            {
                clsWindowAlert alert = new clsWindowAlert();
                FLASHWINFO probe = new FLASHWINFO();
                // The probe targets the same window as the alert, and its results are read after
                // each alert call.
                probe.cbSize = Marshal.SizeOf(probe);
                probe.Handle = form.Handle;

                // The stand-in answers with the count of flashes the window was given before.
                alert.Flash(form.Handle);
                Assert.Equal(50, FlashWindowEx(ref probe));
                alert.Flash(form.Handle);
                alert.Stop(form.Handle);
                Assert.Equal(0, FlashWindowEx(ref probe));
                // A cbSize that is not the structure's size is expected to give 0.
                probe.cbSize = 8;
                Assert.Equal(0, FlashWindowEx(ref probe));
            }
        }

        [Fact]
        public void PaintingAndUpdatesRestoreSelectionScrollAndEvents()
        {
            RichTextBoxEx log = new RichTextBoxEx();
            log.Text = "one two three";
            log.SelectionStart = 4;
            log.SelectionLength = 3;
            Point scroll = new Point(5, 48);
            // EM_SETSCROLLPOS takes a pointer to a POINT, hence the ref Point overload; the event
            // mask goes by value in lParam.
            SendMessage(log.Handle, EM_SETSCROLLPOS, 0, ref scroll);
            SendMessage(log.Handle, EM_SETEVENTMASK, 0, new IntPtr(0x55));

            // Between SuspendPainting and ResumePainting the selection, scroll position and event
            // mask are all disturbed, and each is expected back afterwards.
            log.SuspendPainting();
            log.SelectionStart = 0;
            Point moved = new Point(0, 0);
            SendMessage(log.Handle, EM_SETSCROLLPOS, 0, ref moved);
            SendMessage(log.Handle, EM_SETEVENTMASK, 0, IntPtr.Zero);
            log.ResumePainting();
            Assert.Equal(4, log.SelectionStart);
            Assert.Equal(3, log.SelectionLength);
            SendMessage(log.Handle, EM_GETSCROLLPOS, 0, ref moved);
            Assert.Equal(scroll, moved);
            Assert.Equal(new IntPtr(0x55), SendMessage(log.Handle, EM_GETEVENTMASK, 0, IntPtr.Zero));

            // BeginUpdate clears the event mask, and EndUpdate puts back the one set earlier.
            log.BeginUpdate();
            Assert.Equal(IntPtr.Zero, SendMessage(log.Handle, EM_GETEVENTMASK, 0, IntPtr.Zero));
            log.EndUpdate();
            Assert.Equal(new IntPtr(0x55), SendMessage(log.Handle, EM_GETEVENTMASK, 0, IntPtr.Zero));
        }
    }
}
