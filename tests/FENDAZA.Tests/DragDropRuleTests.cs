/*
 * Checks the two rules the panel's drag and drop rests on: CompareRectangleWithPoint.BinarySearch
 * over hand-built vertical spans, and the insert index that HorizontalFlow and VerticalFlow
 * compute from a point in scrolled-content coordinates. The second test builds the main form with
 * twelve pictures twice. The first panel is shown with 600, and the test checks that a later
 * control starts a new row. The second is shown with 160 and scrolled down.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using FENDAZA.Controls.ExFlowLayoutPanel;
using FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport;
using Xunit;

namespace FENDAZA.Tests
{
    /// <summary>
    /// The rules the panel's drag and drop rests on: finding the item under a point and turning a
    /// point into an insert index.
    /// </summary>
    public class DragDropRuleTests
    {
        /// <summary>
        /// An item covering Y from top, inclusive, to bottom, exclusive; X plays no part.
        /// </summary>
        private sealed class Span : IComparablePoint
        {
            private readonly int top;
            private readonly int bottom;

            public Span(int top, int bottom)
            {
                this.top = top;
                this.bottom = bottom;
            }

            public int ComparePoint(Point p)
            {
                // For the span (10, 20), y 9 gives -1, y 10 gives 0 and y 20 gives 1, so touching
                // spans never both claim a point.
                return p.Y < top ? -1 : bottom <= p.Y ? 1 : 0;
            }
        }

        [Fact]
        public void BinarySearchFindsTheItemAndTakesEndsAndGapsAsDocumented()
        {
            // The gap from 30 to 40 tests the fallback, and five spans leave indexes 1 to 3 for
            // the loop itself.
            Span[] spans = { new Span(0, 10), new Span(10, 20), new Span(20, 30), new Span(40, 50), new Span(50, 60) };
            Assert.Equal(0, CompareRectangleWithPoint.BinarySearch(spans, new Point(0, 0)));
            Assert.Equal(1, CompareRectangleWithPoint.BinarySearch(spans, new Point(0, 15)));
            // The loop runs with lower 1 and upper 3. Middle 2, the span 20 to 30, gives 1, so
            // lower becomes 3. Middle 3 gives 0, so the result is 3.
            Assert.Equal(3, CompareRectangleWithPoint.BinarySearch(spans, new Point(0, 40)));
            Assert.Equal(4, CompareRectangleWithPoint.BinarySearch(spans, new Point(0, 59)));
            // y 60 is the last span's exclusive bottom, so the point lies after every item and
            // Count, 5, comes back.
            Assert.Equal(5, CompareRectangleWithPoint.BinarySearch(spans, new Point(0, 60)));
            // y 35 lies in the gap. Middle 2 gives 1, then middle 3 gives -1, so upper drops below
            // lower. The fallback returns Count - 1, which is 4.
            Assert.Equal(4, CompareRectangleWithPoint.BinarySearch(spans, new Point(0, 35)));
            Assert.Throws<ArgumentException>(() => CompareRectangleWithPoint.BinarySearch(new Span[0], Point.Empty));
        }

        [Fact]
        public void InsertIndexIsBeforeOrAfterTheControlByItsMiddleInRowsAndAScrolledColumn()
        {
            using (Form form = Program.CreateMainForm(TestSupport.Pictures(12)))
            {
                ExFlowLayoutPanel panel = TestSupport.ShowPanel(form, 600);
                Control[] c = panel.Controls.Cast<Control>().ToArray();
                Assert.True(c[5].Top > c[0].Top);

                using (HorizontalFlow rows = new HorizontalFlow(panel))
                {
                    // The left part of a control gives its own index, and the right part gives the
                    // index after it.
                    Assert.Equal(1, rows.PointToInsertIndex(new Point(c[1].Left + 2, c[1].Top + 2)));
                    Assert.Equal(2, rows.PointToInsertIndex(new Point(c[1].Right - 2, c[1].Top + 2)));
                    // Past the last control, or below all content, the index is the control count,
                    // meaning an append.
                    Assert.Equal(c.Length, rows.PointToInsertIndex(new Point(c[c.Length - 1].Right + 100, c[c.Length - 1].Top + 2)));
                    Assert.Equal(c.Length, rows.PointToInsertIndex(new Point(5, panel.DisplayRectangle.Height + 50)));
                    // Right of a later row, the index follows that row's last control.
                    int rowEnd = Array.FindLastIndex(c, x => x.Top == c[5].Top) + 1;
                    Assert.Equal(rowEnd, rows.PointToInsertIndex(new Point(panel.DisplayRectangle.Width + 20, c[5].Top + 2)));
                }

            }

            using (Form form = Program.CreateMainForm(TestSupport.Pictures(12)))
            {
                ExFlowLayoutPanel panel = TestSupport.ShowPanel(form, 160);
                Control[] c = panel.Controls.Cast<Control>().ToArray();
                // The setter takes a positive offset, but the getter reports it as negative, so it
                // is negated to give the pixels scrolled.
                panel.AutoScrollPosition = new Point(0, 30);
                Application.DoEvents();
                int scrolled = -panel.AutoScrollPosition.Y;
                Assert.True(scrolled > 0);
                using (VerticalFlow column = new VerticalFlow(panel))
                {
                    // Points are in content coordinates: the client position plus the scroll.
                    Assert.Equal(2, column.PointToInsertIndex(new Point(5, c[2].Top + scrolled + 2)));
                    Assert.Equal(3, column.PointToInsertIndex(new Point(5, c[2].Bottom + scrolled - 2)));
                    Assert.Equal(c.Length, column.PointToInsertIndex(new Point(5, c[c.Length - 1].Bottom + scrolled - 2)));
                }
            }
        }
    }
}
