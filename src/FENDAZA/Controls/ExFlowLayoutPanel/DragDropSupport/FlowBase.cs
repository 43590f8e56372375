/*
 * Provides the search and the base class that map a drag position inside a FlowLayoutPanel to an
 * insertion index among its children. BinarySearch locates a point in an ordered list of items
 * that each report whether the point lies before, inside or after them. FlowBase holds the panel,
 * the marker Beam and the index of the control being dragged, and converts positions into
 * scroll-independent virtual coordinates shared by its Cell objects. Subclasses build the cell
 * table and create the beam; Draw must be called from the panel's Paint to show it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Diagnostics;

namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    /// <summary>
    /// Items must be in layout order, and ComparePoint must return a negative value when the point
    /// lies before the item, zero inside it and positive after it.
    /// </summary>
    public static class CompareRectangleWithPoint
    {
        /// <summary>
        /// 与えられたリストでのptの含有位置をバイナリサーチします
        /// </summary>
        /// <typeparam name="T">IComparablePoint型のみ</typeparam>
        /// <param name="list">サーチする対象</param>
        /// <param name="p">サーチするポイント</param>
        /// <returns>含有するindex</returns>
        /// <exception cref="ArgumentException">listが１つも指定されていない</exception>
        public static int BinarySearch<T>(IList<T> list, Point p) where T : IComparablePoint
        {
            if (list == null || list.Count <= 0)
                throw new ArgumentException("listには最低１つのアイテムが必要です。");

            // The last item is checked first so a point past the end returns Count without
            // searching.
            int compare = list[list.Count - 1].ComparePoint(p);
            if (0 < compare)
                return list.Count; // 含む物が無い->pが最後の物より後
            else if (compare == 0)
                return list.Count - 1; // 最後の物に含まれる

            if (list[0].ComparePoint(p) == 0)
                return 0;

            // 二分探索法
            int lower = 1;
            // The first and last items were already checked, so only indices 1 to Count-2 are
            // searched; with a single item this range is empty and the result is 0.
            int upper = list.Count - 2;
            while (lower <= upper)
            {
                // 中央の値 
                int middle = (upper - lower) / 2 + lower;
                // Written as lower plus half the difference so the sum cannot overflow. Example:
                // five items, point inside item 2: lower 1, upper 3, middle 2, which compares 0
                // and is returned.
                int c = list[middle].ComparePoint(p);
                if (c == 0)
                {
                    return middle;
                }
                else if (c < 0)
                {
                    // A negative result means the point lies before the middle item, so the upper
                    // half is dropped.
                    upper = middle - 1;
                }
                else
                {
                    lower = middle + 1;
                }
            }

            return list.Count - 1; // 見つからなかったので一番下
        }
    }

    /// <summary>
    /// Requires a left-to-right panel because subclasses build rows assuming controls flow left to
    /// right; other directions throw in the constructor.
    /// </summary>
    public abstract class FlowBase : IDisposable
    {
        /// <summary>
        /// Both sentinels are negative, so callers can treat any index below zero as no drop
        /// position.
        /// </summary>
        public const int NotContain = -2; // カーソルがFlowLayoutPanel内に無い
        public const int OnSource = -3;   // ドラッグ元のControlが降られているだけ

        protected FlowLayoutPanel panel;

        /// <summary>
        /// Left null here; a subclass that supports the marker creates it.
        /// </summary>
        protected Beam beam;
        /// <summary>
        /// Starts as NotContain; a subclass sets it to the index of the child reporting IsSource.
        /// </summary>
        protected int sourceIndex;

        private bool disposed;

        public FlowBase(FlowLayoutPanel panel)
        {
            if (panel.FlowDirection != FlowDirection.LeftToRight || panel.RightToLeft != RightToLeft.No)
            {
                throw new NotSupportedException("FlowDirection.LeftToRight, RightToLeft.No 以外は未対応です");
            }

            this.panel = panel;
            sourceIndex = NotContain;
        }

        public abstract int PointToInsertIndex(Point p);
        public void Draw(PaintEventArgs e)
        {
            // AutoScrollPosition is passed so beam positions kept in virtual coordinates are
            // shifted back into client coordinates.
            if (beam != null) beam.Draw(e, panel.AutoScrollPosition);
        }
        protected Point PointToVertualClientPoint(Point rp)
        {
            // AutoScrollPosition is zero or negative, so subtracting it adds the scrolled
            // distance: a child at client y=20 with the content scrolled down 100 px maps to
            // virtual y=120.
            return new Point(rp.X - panel.AutoScrollPosition.X, rp.Y - panel.AutoScrollPosition.Y);
        }

        public void MoveBeam(int x, int y, int length)
        {
            // Assumes a subclass has created beam; ZeroFlow never does and never calls this.
            beam.Move(new Point(x, y), length, panel);
        }

        /// <summary>
        /// Calls to this method are compiled in only when the PAINT symbol is defined.
        /// </summary>
        [Conditional("PAINT")]
        protected abstract void PaintCell(PaintEventArgs e);

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// The flag makes repeated calls harmless; the finalizer path does not touch the managed
        /// beam.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    if (beam != null)
                    {
                        beam.Dispose();
                        beam = null;
                    }
                }
            }
            disposed = true;
        }
        ~FlowBase()
        {
            Dispose(false);
        }

        /// <summary>
        /// Controlを含む、操作を行うSuper Class
        /// </summary>
        protected abstract class Cell : IComparablePoint
        {
            public const int Margin = 2;                // Control毎のマージン

            /// <summary>
            /// The position in panel.Controls, which is also the insertion index for a drop before
            /// this control.
            /// </summary>
            protected readonly int index;          // Panel.Controls.IndexOf(control)
            protected readonly Control control;
            /// <summary>
            /// Held in virtual coordinates and includes the control's margins; rows later stretch
            /// it to fill the row.
            /// </summary>
            protected Rectangle rectangle;         // 実際のcontrolの大きさ

            public int ControlIndex
            {
                get { return index; }
            }
            public Control Control
            {
                get { return control; }
            }

            public int Top { get { return rectangle.Y; } set { rectangle.Y = value; } }
            /// <summary>
            /// The setter changes only the height and keeps Y, so Top must be set before Bottom, as
            /// Row.Fit does.
            /// </summary>
            public int Bottom { get { return rectangle.Bottom; } set { rectangle.Height = value - rectangle.Y; } }
            public int Left { get { return rectangle.X; } set { rectangle.X = value; } }
            /// <summary>
            /// Like Bottom, the setter keeps X and changes the width.
            /// </summary>
            public int Right { get { return rectangle.Right; } set { rectangle.Width = value - rectangle.X; } }

            public Cell(int index, Control c, FlowBase flowBase)
            {
                this.index = index;
                control = c;

                Point p = flowBase.PointToVertualClientPoint(c.Location);
                // Margins are included: a control at (10,5) with 3 px margins and size 80 by 20
                // gives a rectangle at (7,2) of size 86 by 26.
                rectangle = new Rectangle(p.X - c.Margin.Left, p.Y - c.Margin.Top, c.Bounds.Width + c.Margin.Horizontal, c.Bounds.Height + c.Margin.Vertical);
            }

            /// <summary>
            /// Only children implementing IDragSource can be the dragged control; others always
            /// report false.
            /// </summary>
            public bool IsOnSource
            {
                get
                {
                    IDragSource ec = control as IDragSource;
                    if (ec == null) return false;
                    return ec.IsSource;
                }
            }

            [Conditional("PAINT")]
            public void PaintCell(PaintEventArgs e, Point autoScrollPosition)
            {
                // Cells outside the clip rectangle are skipped.
                if (e.ClipRectangle.IntersectsWith(rectangle) && control != null)
                {
                    using (var b = new LinearGradientBrush(rectangle, control.BackColor, Color.White, LinearGradientMode.Vertical))
                    {
                        e.Graphics.FillRectangle(b, rectangle);
                    }
                }
            }

            /// <summary>
            /// diff is the horizontal scroll position used to bring control bounds into virtual
            /// coordinates.
            /// </summary>
            public abstract int PointToInsertIndex(Point p, int diff);
            /// <summary>
            /// 後ろにたっているControlとの間にBeamを移動する
            /// </summary>
            /// <param name="nextCell">後ろにたっているCell</param>
            /// <param name="flowBase"></param>
            public abstract void MoveBeamCellGap(Cell nextCell, FlowBase flowBase);
            /// <summary>
            /// 自分の左に移動する
            /// </summary>
            /// <param name="flowBase"></param>
            public abstract void MoveBeamFront(FlowBase flowBase);
            /// <summary>
            /// 自分の右に移動する
            /// </summary>
            /// <param name="flowBase"></param>
            public abstract void MoveBeamBack(FlowBase flowBase);

            /// <summary>
            /// Follows the BinarySearch contract: negative before the cell, zero inside, positive
            /// after.
            /// </summary>
            public abstract int ComparePoint(Point p);
        }
    }

    /// <summary>
    /// CustomFlowLayoutを操作できるようにするクラス。
    /// </summary>
    public sealed class ZeroFlow : FlowBase
    {
        public ZeroFlow(FlowLayoutPanel panel)
            : base(panel)
        {
        }
        /// <summary>
        /// Always reports index 0 and creates no beam, so nothing is drawn.
        /// </summary>
        public override int PointToInsertIndex(Point p)
        {
            return 0;
        }
        protected override void PaintCell(PaintEventArgs e)
        {
        }
    }
}
