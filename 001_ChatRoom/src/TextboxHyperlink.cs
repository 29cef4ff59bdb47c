/*
 * Chat text box built on FastColoredTextBox that turns URLs into styled, clickable blocks.
 * InsertText splits incoming text with a regex. Plain parts go to the base insert, and each URL
 * goes through InsertSpecial, which styles the inserted range and records its bounds as a
 * BlockDesc. Mouse moves track the character under the pointer. Clicks and tooltips look that
 * place up in the recorded blocks, so they depend on the last mouse move.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.Diagnostics;
using FastColoredTextBoxNS;

namespace ChatRoom
{
    public class TextboxHyperlink : FastColoredTextBox
    {
        TextStyle linkStyle;
        TextStyle visitedLinkStyle;
        TextStyle boldStyle;
        List<BlockDesc> blockDescs;
        Point lastMouseCoord;
        Place lastPlace;
        /// <summary>
        /// Sentinel meaning no character is close enough to the pointer.
        /// </summary>
        readonly Place emptyPlace = new Place(-1, -1);

        public TextboxHyperlink()
        {
            //add URL style
            linkStyle = new TextStyle(Brushes.Blue, null, FontStyle.Underline);
            visitedLinkStyle = new TextStyle(Brushes.Brown, null, FontStyle.Underline);
            boldStyle = new TextStyle(Brushes.Navy, null, FontStyle.Bold);
            blockDescs = new List<BlockDesc>();
        }

        public new void NewLine()
        {
            AppendText("\n");
        }

        public void InsertURL(string text)
        {
            BlockDesc desc = new BlockDesc();
            desc.URL = text;
            InsertSpecial(text, desc);
        }

        public void AppendURL(string text)
        {
            // Moves the caret to the end so the URL goes after all existing text.
            SelectionStart = TextLength;
            InsertURL(text);
        }


        public new void InsertText(string Text)
        {
            var regex = new System.Text.RegularExpressions.Regex(@"\b\({0,1}((http://www\.|http://|https://|ftp://)[^,""\s<)]*)\b", System.Text.RegularExpressions.RegexOptions.Compiled | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            // Index just past the previous match; the text between matches is inserted unstyled.
            int i = 0;
            foreach (System.Text.RegularExpressions.Match m in regex.Matches(Text))
            {
                base.InsertText(Text.Substring(i, m.Index - i));
                InsertURL(m.Value);
                i = m.Index + m.Length;
            }
            // Inserts the text after the last match; with no matches this is the whole text.
            if (i < Text.Length)
                base.InsertText(Text.Substring(i));
        }

        void InsertSpecial(string text, BlockDesc desc)
        {
            //insert special text
            Place p = Selection.Start;
            // Collapses any selection so the insert adds text instead of replacing the selected
            // text.
            SelectionLength = 0;

            base.InsertText(text);

            // Reselects exactly the inserted text so only it gets the style.
            Selection.Start = p;
            SelectionLength = text.Length;
            // Bold takes precedence; a bold block gets no link style even if it has a URL.
            if (desc.IsBold)
                Selection.SetStyle(boldStyle);
            else if (!string.IsNullOrEmpty(desc.URL))
                Selection.SetStyle(linkStyle);

            // Only blocks with a URL or tooltip are recorded, since clicks and tooltips only look
            // these up.
            if (!string.IsNullOrEmpty(desc.URL) || !string.IsNullOrEmpty(desc.ToolTip))
            {
                //remember bounds of the block
                desc.Start = p;
                desc.End = Selection.End;
                blockDescs.Add(desc);
                //restore selection
                Selection.Start = Selection.End;
            }
        }

        BlockDesc GetDesc(Place place)
        {
            //use binary search for check occupation of the place into the blocks
            var compBlock = new BlockDesc();
            compBlock.Start = place;
            compBlock.End = place;
            // Searches with a zero-width block at the place; whether it matches a stored block
            // depends on BlockDesc's comparison.
            int i = blockDescs.BinarySearch(compBlock);
            if (i >= 0)
                return blockDescs[i];
            else
                return null;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            lastMouseCoord = e.Location;
            Cursor = Cursors.IBeam;
            //get place under mouse
            lastPlace = PointToPlace(lastMouseCoord);
            //check the symbol under mouse for belonging to the hyperlink style
            //we need additional check that mouse is near to the symbol
            Point p = PlaceToPoint(lastPlace);
            // PointToPlace snaps to the nearest character even far from any text, so places more
            // than two character widths or heights away are treated as empty.
            if (Math.Abs(p.X - lastMouseCoord.X) > this.CharWidth * 2 ||
                 Math.Abs(p.Y - lastMouseCoord.Y) > this.CharHeight * 2)
                lastPlace = emptyPlace;
            if (lastPlace != emptyPlace)
            {
                //get styles of this char 
                var styles = GetStylesOfChar(lastPlace);
                if (styles.Contains(linkStyle) | styles.Contains(visitedLinkStyle))
                {
                    Cursor = Cursors.Hand;
                }
            }
            base.OnMouseMove(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            // Uses the place from the last mouse move, not e.Location.
            var desc = GetDesc(lastPlace);
            if (desc != null && !string.IsNullOrEmpty(desc.URL))
            {
                //mark visited links
                new Range(this, desc.Start, desc.End).ClearStyle(linkStyle);
                new Range(this, desc.Start, desc.End).SetStyle(visitedLinkStyle);
                // Deferred with BeginInvoke so the URL opens after the mouse-down handling
                // finishes.
                this.BeginInvoke((MethodInvoker)delegate { Process.Start(desc.URL); });
            }        
            base.OnMouseDown(e);
        }

        protected override void OnToolTip()
        {
            if (this.ToolTip != null)
            {
                var desc = GetDesc(lastPlace);
                if (desc != null)
                {
                    //set and show tooltip if block has defined tooltip or URL
                    string text = desc.ToolTip ?? desc.URL;
                    this.ToolTip.SetToolTip(this, text);
                    // Shown one line below the pointer so it does not cover the hovered text.
                    this.ToolTip.Show(text, this, new Point(lastMouseCoord.X, lastMouseCoord.Y + this.CharHeight));
                }
            }
        }
    }
}
