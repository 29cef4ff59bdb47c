namespace ChatRoom.My
{
    /// <summary>
    /// The program's one application object and its forms, each made on first use.
    /// </summary>
    internal static class MyProject
    {
        private static readonly MyApplication _Application = new MyApplication();

        internal static MyApplication Application
        {
            get { return _Application; }
        }

        internal static class Forms
        {
            private static global::ChatRoom.frmParent _frmParent;

            internal static global::ChatRoom.frmParent frmParent
            {
                get
                {
                    if (_frmParent == null || _frmParent.IsDisposed)
                        _frmParent = new global::ChatRoom.frmParent();
                    return _frmParent;
                }
            }
        }
    }

    /// <summary>
    /// Made by MyApplication; the program runs with IsSingleInstance off, so it listens to
    /// nothing.
    /// </summary>
    internal class SingleInstanceListener
    {
    }
}
