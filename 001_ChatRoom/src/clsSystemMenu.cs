/*
 * Wraps user32 calls that edit a window's system menu: GetSysMenuHandle turns a form handle into a
 * menu handle, which the append and remove methods then take. Native results are returned
 * unchanged.
 */
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;

namespace ChatRoom
{
    public class clsSystemMenu
    {
        private const int WM_SYSCOMMAND = 0x112;  // system menu event ID
        private const int ID_ABOUT = 1000;      // local ID for the menu item I added...

        // flags for AppendMenu() and RemoveMenu()
        private enum enumMF : int
        {
            BYPOSITION = 0x400,
            STRING = 0x0,
            SEPARATOR = 0x800,
            REMOVE = 0x1000,
        }

        [DllImport("user32.dll", EntryPoint = "GetSystemMenu")]
        private static extern int GetSystemMenu(int hwnd, bool bRevert);

        [DllImport("user32.dll", EntryPoint = "AppendMenuA")]
        private static extern long AppendMenu(int hMenu, enumMF wFlags, int wIDNewItem, string lpNewItem);

        [DllImport("user32.dll", EntryPoint = "RemoveMenu")]
        private static extern long RemoveMenu(int hMenu, int nPosition, enumMF wFlags);

        // class constructor
        public clsSystemMenu() { }

        public int GetSysMenuHandle(int frmHandle)
        {
            // Passing false returns the window's own menu for editing instead of resetting it to
            // the default.
            return GetSystemMenu(frmHandle, false);
        }

        public long RemoveSysMenu(int mnuHandle, int mnuPosition)
        {
            // Without BYPOSITION in the flags, the position argument is read as a command ID.
            return RemoveMenu(mnuHandle, mnuPosition, enumMF.REMOVE);
        }

        public long AppendSysMenu(int mnuHandle, int MenuID, string mnuText)
        {
            // MenuID is the value a WM_SYSCOMMAND message carries when this item is chosen.
            return AppendMenu(mnuHandle, enumMF.STRING, MenuID, mnuText);
        }

        public long AppendSeparator(int mnuHandle)
        {
            // A separator needs no ID or text.
            return AppendMenu(mnuHandle, enumMF.SEPARATOR, 0, null);
        }
    }
}
