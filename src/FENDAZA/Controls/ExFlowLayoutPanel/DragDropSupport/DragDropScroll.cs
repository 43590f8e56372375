/*
 * Scrolls a ScrollableControl while something is dragged near its edges. Scroll turns the screen
 * position into client coordinates and checks the vertical and then the horizontal bar. Each axis
 * scrolls toward the nearer edge when the pointer is within 60 px of it, by LargeChange within 30
 * px and by SmallChange otherwise. It is meant to be called on each drag-over event.
 */
using System.Windows.Forms;
using System.Drawing;

namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    public static class DragDropScroll
    {
        // ドラッグ中にスクロールが発生するエリア
        private const int DragScrollZoneWidth = 60;   // ゾーン幅
        private const int HighSpeedScrollZoneWidth = 30;	 // 高速スクロールゾーン幅

        // スクロールの方向
        private enum ScrollDirection
        {
            None = 0,
            /// <summary>
            /// Up and Left share the value 1 and Down and Right the value 2, so one enum serves
            /// both axes.
            /// </summary>
            Up = Left,
            Down = Right,
            Left = 1,
            Right = 2,
        }

        public static void Scroll(ScrollableControl control, int x, int y)
        {
            // Without AutoScroll or any visible bar there is nothing to scroll, so the point is
            // not examined.
            if (control.AutoScroll == false || (control.VerticalScroll.Visible == false && control.HorizontalScroll.Visible == false))
            {
                return;
            }
            // Drag events report screen coordinates, which is why the point is converted before
            // the bounds check.
            var p = control.PointToClient(new Point(x, y));
            // Points outside the client area, including one exactly beyond an edge, leave the
            // scroll position unchanged; the edges themselves count as inside.
            if (control.ClientRectangle.Top > p.Y || control.ClientRectangle.Bottom < p.Y || control.ClientRectangle.Left > p.X || control.ClientRectangle.Right < p.X)
            {
                return;
            }

            // Both axes are checked on each call, so a point near a corner can scroll both bars at
            // once.
            InnerCheckScroll(control, p.Y, control.ClientRectangle.Top, control.ClientRectangle.Bottom, control.VerticalScroll);

            InnerCheckScroll(control, p.X, control.ClientRectangle.Left, control.ClientRectangle.Right, control.HorizontalScroll);
        }

        private static void InnerCheckScroll(ScrollableControl control, int point, int start, int end, ScrollProperties scrollProp)
        {
            if (scrollProp.Visible == false)
            {
                return;
            }

            // Distance from the starting (top or left) edge; gap is the distance to the ending
            // edge.
            int p = point - start;
            int gap = end - point;

            // Outside both 60 px zones nothing happens; a client height of 160 leaves a 40 px band
            // in the middle with no scrolling.
            if (p >= DragScrollZoneWidth && gap >= DragScrollZoneWidth)
            {
                return;
            }

            // The nearer edge wins; on a tie, or when both zones overlap in a client under 120 px,
            // p equal to gap goes Down. Example: height 160, y=20 gives p=20, gap=140, so Up by
            // LargeChange because 20 is under 30.
            ScrollDirection direction = p < gap ? ScrollDirection.Up : ScrollDirection.Down;
            // The last value a scroll bar can reach; its thumb then ends at Maximum.
            int lastValue = scrollProp.Maximum - scrollProp.LargeChange + 1;
            // At Minimum already, an Up request does nothing.
            if (direction == ScrollDirection.Up && scrollProp.Minimum < scrollProp.Value)
            {
                // 上にスクロール
                int newValue = scrollProp.Value - GetChangeValue(p, scrollProp);
                // Clamped so a LargeChange step near the top cannot go below Minimum.
                if (newValue < scrollProp.Minimum)
                {
                    newValue = scrollProp.Minimum;
                }
                scrollProp.Value = newValue;
            }
            else if (direction == ScrollDirection.Down && scrollProp.Value < lastValue)
            {
                // 下にスクロール
                int newValue = scrollProp.Value + GetChangeValue(gap, scrollProp);
                // The new value is clamped to the last reachable value so a step cannot go past the
                // end.
                if (lastValue < newValue)
                {
                    newValue = lastValue;
                }
                scrollProp.Value = newValue;
            }
        }

        /// <summary>
        /// ドラッグの位置からスクロールする量を求めます。
        /// </summary>
        /// <param name="gap">ドラッグ位置とウィンドウの端との距離</param>
        /// <param name="scrollProp">スクロールのプロパティ</param>
        /// <returns>スクロールする量</returns>
        private static int GetChangeValue(int gap, ScrollProperties scrollProp)
        {
            // 高速スクロールの範囲であれば
            if (gap < HighSpeedScrollZoneWidth)
            {
                // 高速スクロール
                return scrollProp.LargeChange;
            }

            // Between 30 and 60 px from the edge the slower SmallChange step is used.
            return scrollProp.SmallChange;
        }
    }
}
