using System;
using System.Drawing;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using FastColoredTextBoxNS;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ChatRoom.Tests
{
    /// <summary>
    /// Test helpers: raise a control's protected On... methods as Windows Forms would, and pump
    /// messages until something happens.
    /// </summary>
    static class Ui
    {
        public static void Raise(Control control, string method, EventArgs e)
        {
            typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { e.GetType() }, null)
                .Invoke(control, new object[] { e });
        }

        /// <summary>
        /// Moves the mouse onto a character, presses the button there and clicks.
        /// </summary>
        public static void Click(FastColoredTextBox box, Place place)
        {
            Point p = box.PlaceToPoint(place);
            MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, p.X + 1, p.Y + 1, 0);
            Raise(box, "OnMouseMove", e);
            Raise(box, "OnMouseDown", e);
            Raise(box, "OnClick", EventArgs.Empty);
        }

        public static void PumpUntil(Func<bool> condition)
        {
            DateTime end = DateTime.Now.AddSeconds(10);
            while (!condition())
            {
                Assert.True(DateTime.Now < end, "timed out");
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }

        public static T Field<T>(object owner, Type type, string name)
        {
            return (T)type.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);
        }
    }
}
