/*
 * Drives the program's check-box panel through its drag events and checks the resulting child
 * order, the ChildIndexChanging and ChildIndexChanged events, and auto-scrolling near the edges.
 * The last test checks the cursors a dragged check box shows. Helpers turn client points into
 * DragEventArgs and replay enter, over and drop on one args object. They also mark the check box
 * as the source through its private isSource field for the length of one drop.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using FENDAZA.Controls.ExFlowLayoutPanel;
using FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport;
using Xunit;

namespace FENDAZA.Tests
{
    /// <summary>
    /// Drag and drop in the program's panel of check boxes, driven through the panel's drag events
    /// as Windows Forms raises them while a check box is being dragged.
    /// </summary>
    public class ExFlowLayoutPanelTests
    {
        /// <summary>
        /// The panel's texts look like "fendaza-a.png", so character 8 is the single letter that
        /// names each check box.
        /// </summary>
        private static string[] Order(Panel panel)
        {
            return panel.Controls.Cast<Control>().Select(c => c.Text.Substring(8, 1)).ToArray();
        }

        /// <summary>
        /// Drag events carry screen coordinates, so the client point is converted first. No keys
        /// are held, every effect is allowed and the starting effect is None.
        /// </summary>
        private static DragEventArgs DragArgs(Control panel, object data, Point clientPoint)
        {
            Point screen = panel.PointToScreen(clientPoint);
            return new DragEventArgs(new DataObject(data), 0, screen.X, screen.Y, DragDropEffects.All, DragDropEffects.None);
        }

        /// <summary>
        /// Drags the check box over the panel and drops it at the point, in the panel's client
        /// coordinates.
        /// </summary>
        private static void DragAndDrop(ExFlowLayoutPanel panel, DropSourceCheckBox source, Point clientPoint)
        {
            // Setting the private flag makes the panel treat this check box as the control being
            // dragged. Clearing it afterwards keeps one drop from affecting the next.
            FieldInfo isSource = typeof(DropSourceCheckBox).GetField("isSource", BindingFlags.Instance | BindingFlags.NonPublic);
            isSource.SetValue(source, true);
            DragEventArgs e = DragArgs(panel, source, clientPoint);
            TestSupport.Raise(panel, "OnDragEnter", e);
            TestSupport.Raise(panel, "OnDragOver", e);
            TestSupport.Raise(panel, "OnDragDrop", e);
            isSource.SetValue(source, false);
        }

        /// <summary>
        /// Points a quarter in from either side, vertically centred, land clearly in one half of a
        /// control.
        /// </summary>
        private static Point RightHalf(Control c)
        {
            return new Point(c.Left + c.Width * 3 / 4, c.Top + c.Height / 2);
        }

        private static Point LeftHalf(Control c)
        {
            return new Point(c.Left + c.Width / 4, c.Top + c.Height / 2);
        }

        [Fact]
        public void DropInARowMovesTheCheckBoxToTheBeamPosition()
        {
            using (Form form = Program.CreateMainForm(TestSupport.Pictures(3)))
            {
                ExFlowLayoutPanel panel = TestSupport.ShowPanel(form, 0);
                var c = panel.Controls.OfType<DropSourceCheckBox>().ToArray();
                Assert.Equal(c[0].Top, c[2].Top);
                var moves = new List<int[]>();
                int changed = 0;
                // The handler records the current and requested index of every attempted move; the
                // next handler counts only completed moves.
                panel.ChildIndexChanging += (s, idx, newIdx, e) => moves.Add(new[] { idx, newIdx });
                panel.ChildIndexChanged += (s, e) => changed++;

                // Moving forward: insert index 2 is taken after the source leaves slot 0.
                DragAndDrop(panel, c[0], RightHalf(c[1]));
                Assert.Equal(new[] { "b", "a", "c" }, Order(panel));
                Assert.Equal(new[] { 0, 1 }, moves.Single());
                Assert.Equal(1, changed);

                // "c" sits at 2 and drops on the left half of "b" at 0, so the insert index is 0
                // and "c" moves from 2 to 0.
                DragAndDrop(panel, c[2], LeftHalf(c[1]));
                Assert.Equal(new[] { "c", "b", "a" }, Order(panel));
                Assert.Equal(new[] { 2, 0 }, moves.Last());

                // A drop on the source's own place, either side of it, changes nothing.
                DragAndDrop(panel, c[2], RightHalf(c[2]));
                // "c" is at 0, and the left half of "b" at 1 gives insert index 1. That is the
                // slot right after the source, so it is also a no-op.
                DragAndDrop(panel, c[2], LeftHalf(c[1]));
                Assert.Equal(new[] { "c", "b", "a" }, Order(panel));
                Assert.Equal(2, changed);

                // This handler is added after the recording one, so the move is still recorded but
                // cancelled, and no completion is counted.
                panel.ChildIndexChanging += (s, idx, newIdx, e) => e.Cancel = true;
                // "b" at 1 aims for slot 0 before "c"; the cancel leaves the order alone.
                DragAndDrop(panel, c[1], LeftHalf(c[2]));
                Assert.Equal(new[] { "c", "b", "a" }, Order(panel));
                Assert.Equal(2, changed);
            }
        }

        [Fact]
        public void DropInASingleColumnGoesByTheUpperOrLowerHalf()
        {
            using (Form form = Program.CreateMainForm(TestSupport.Pictures(3)))
            {
                ExFlowLayoutPanel panel = TestSupport.ShowPanel(form, 160);
                var c = panel.Controls.OfType<DropSourceCheckBox>().ToArray();
                Assert.Equal(c[0].Left, c[2].Left);

                // "a" at 0 drops on the lower part of "b", giving insert index 2, which becomes
                // index 1 once "a" leaves slot 0.
                DragAndDrop(panel, c[0], new Point(5, c[1].Bottom - 2));
                Assert.Equal(new[] { "b", "a", "c" }, Order(panel));
                // "c" at 2 drops on the upper part of "b" at 0, giving insert index 0.
                DragAndDrop(panel, c[2], new Point(5, c[1].Top + 2));
                Assert.Equal(new[] { "c", "b", "a" }, Order(panel));
            }
        }

        [Fact]
        public void DraggingNearAnEdgeScrollsBySmallChangeOutsideAndLargeChangeInside()
        {
            using (Form form = Program.CreateMainForm(TestSupport.Pictures(12)))
            {
                // Twelve pictures shown with 160 overflow the client area, so a vertical scroll
                // bar appears.
                ExFlowLayoutPanel panel = TestSupport.ShowPanel(form, 160);
                DropSourceCheckBox source = panel.Controls.OfType<DropSourceCheckBox>().First();
                VScrollProperties scroll = panel.VerticalScroll;
                Assert.True(scroll.Visible);
                Assert.NotEqual(scroll.SmallChange, scroll.LargeChange);
                int height = panel.ClientSize.Height;
                TestSupport.Raise(panel, "OnDragEnter", DragArgs(panel, source, new Point(10, height / 2)));
                // The program's panel leaves a band in the middle where nothing scrolls.
                TestSupport.Raise(panel, "OnDragOver", DragArgs(panel, source, new Point(10, height / 2)));
                Assert.Equal(0, scroll.Value);

                // The nearer edge decides the direction; 30 to 59 pixels from it is the outer zone.
                TestSupport.Raise(panel, "OnDragOver", DragArgs(panel, source, new Point(10, height - 34)));
                Assert.Equal(scroll.SmallChange, scroll.Value);
                // At the bottom it stops at the last value a scroll bar can reach.
                int last = scroll.Maximum - scroll.LargeChange + 1;
                // One LargeChange from here would overshoot, so the next step shows the clamp.
                Assert.True(scroll.SmallChange + scroll.LargeChange > last);
                // Ten pixels from the edge is the inner zone, which asks for a LargeChange.
                TestSupport.Raise(panel, "OnDragOver", DragArgs(panel, source, new Point(10, height - 10)));
                Assert.Equal(last, scroll.Value);
                TestSupport.Raise(panel, "OnDragOver", DragArgs(panel, source, new Point(10, height - 10)));
                Assert.Equal(last, scroll.Value);
                // The pointer is 33 pixels from the top, in the outer zone, so the panel scrolls
                // up one SmallChange.
                TestSupport.Raise(panel, "OnDragOver", DragArgs(panel, source, new Point(10, 33)));
                Assert.Equal(last - scroll.SmallChange, scroll.Value);
                // A LargeChange up would go below zero, as the earlier assert shows, so the value
                // clamps to 0.
                TestSupport.Raise(panel, "OnDragOver", DragArgs(panel, source, new Point(10, 10)));
                Assert.Equal(0, scroll.Value);
                TestSupport.Raise(panel, "OnDragLeave", EventArgs.Empty);
            }
        }

        /// <summary>
        /// The badge's pixels, all but its magenta background, stand together somewhere wholly
        /// inside the cursor's image, and no pinkish edge of that background is left.
        /// </summary>
        private static void AssertShowsWholeBadge(Cursor cursor, Bitmap badge)
        {
            // The cursor's handle is read back as an icon bitmap so its pixels can be compared.
            using (Bitmap image = Icon.FromHandle(cursor.Handle).ToBitmap())
            {
                int[,] pixels = new int[image.Width, image.Height];
                for (int y = 0; y < image.Height; y++)
                {
                    for (int x = 0; x < image.Width; x++)
                    {
                        Color c = image.GetPixel(x, y);
                        // Any visible strongly pink pixel counts as a leftover fringe of the
                        // badge's magenta background.
                        Assert.False(c.A > 0 && c.R > 200 && c.G < 60 && c.B > 150, "pinkish pixel " + c);
                        pixels[x, y] = c.ToArgb();
                    }
                }
                var badgePixels = (from y in Enumerable.Range(0, badge.Height)
                                   from x in Enumerable.Range(0, badge.Width)
                                   where badge.GetPixel(x, y).ToArgb() != Color.Magenta.ToArgb()
                                   select new { x, y, argb = badge.GetPixel(x, y).ToArgb() }).ToList();
                // Every offset where the badge fits wholly inside the image is tried, and one
                // exact match of all badge pixels suffices.
                bool whole = Enumerable.Range(0, image.Width - badge.Width + 1).Any(left => Enumerable.Range(0, image.Height - badge.Height + 1)
                    .Any(top => badgePixels.All(p => pixels[left + p.x, top + p.y] == p.argb)));
                Assert.True(whole);
            }
        }

        [Fact]
        public void TheDragCursorShowsTheControlWithAPlusOrStopBadge()
        {
            using (Form form = Program.CreateMainForm(TestSupport.Pictures(1)))
            {
                DropSourceCheckBox source = TestSupport.ShowPanel(form, 0).Controls.OfType<DropSourceCheckBox>().Single();
                // The mouse goes down on the check box first, as at the start of a real drag.
                TestSupport.Raise(source, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0));
                var cursors = new List<Cursor>();
                foreach (DragDropEffects effect in new[] { DragDropEffects.Move, DragDropEffects.Copy, DragDropEffects.None })
                {
                    GiveFeedbackEventArgs feedback = new GiveFeedbackEventArgs(effect, true);
                    TestSupport.Raise(source, "OnGiveFeedback", feedback);
                    Assert.False(feedback.UseDefaultCursors);
                    cursors.Add(Cursor.Current);
                }
                // The cursor for Copy carries the plus badge and the one for None the stop badge.
                // The Move cursor is checked only for being distinct.
                AssertShowsWholeBadge(cursors[1], Properties.Resources.Plus);
                AssertShowsWholeBadge(cursors[2], Properties.Resources.Stop);
                Assert.Equal(3, cursors.Distinct().Count());
                Assert.DoesNotContain(Cursors.Default, cursors);
                // Releasing the mouse must restore the default cursor.
                TestSupport.Raise(source, "OnMouseUp", new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0));
                Assert.Same(Cursors.Default, Cursor.Current);
            }
        }
    }
}
