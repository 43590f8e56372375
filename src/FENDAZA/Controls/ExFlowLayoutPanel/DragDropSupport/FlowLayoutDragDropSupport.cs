/*
 * Adds drop-target behaviour to a FlowLayoutPanel that lays out left to right. It keeps a flow
 * object that matches the current arrangement of the panel's children: ZeroFlow with no children,
 * VerticalFlow when they stack in a column, and HorizontalFlow otherwise. The panel's Layout event
 * rebuilds that flow, Paint draws it, and PointToInsertIndex turns a screen point into an insert
 * index through it. ContainsClientRectangle and AllowDragDropMove set DragEventArgs.Effect and
 * report whether a drop may go ahead. Destroying the panel's handle disposes the helper, which
 * unhooks the events, repaints the panel and disposes the flow.
 */
namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// ドラッグドロップ時に動作を提供するクラスです。
    /// </summary>
    public sealed class FlowLayoutDragDropSupport:IDisposable
    {
        /// <summary>
        /// Passed through from FlowBase so callers can compare PointToInsertIndex results against
        /// it; VerticalFlow returns it when the pointer is at the dragged child's own position.
        /// </summary>
        public const int OnSource = FlowBase.OnSource;

        private FlowBase flow;
        private FlowLayoutPanel panel;

        private bool disposed = false;

        /// <summary>
        /// インスタンスを初期化します。
        /// </summary>
        public FlowLayoutDragDropSupport(FlowLayoutPanel panel)
        {
            // The same check runs again on every Layout, because the panel's direction properties
            // can change after construction.
            if(!(panel.FlowDirection == FlowDirection.LeftToRight
                && panel.RightToLeft == RightToLeft.No))
            {
                throw new NotSupportedException(
                    "FlowDirection.LeftToRight, RightToLeft.No 以外は未対応です");
            }

            this.panel = panel;
            this.panel.Layout +=
                new LayoutEventHandler(Recreate);
            this.panel.HandleDestroyed +=
                new EventHandler(ExFlowLayoutPanel_HandleDestroyed);
            this.panel.Paint +=
                new PaintEventHandler(panel_Paint);

            // Built straight away so that Paint and PointToInsertIndex have a flow before the
            // first Layout event.
            flow = this.CreateFlow();
        }
 
        private FlowBase CreateFlow()
        {
            if (!panel.HasChildren)
            {
                return new ZeroFlow(panel);
            }

            if (IsFlowVertical())
            {
                return new VerticalFlow(panel);
            }

            return new HorizontalFlow(panel);
        }

        public Point PointToVertualClientPoint(Point rp)
        {
            // AutoScrollPosition is zero or negative when the panel is scrolled, so subtracting it
            // adds the scroll offset: scrolled down 50 pixels, Y is -50 and a client y of 10
            // becomes 60 in the scrolled display area.
            return new Point(
                rp.X - panel.AutoScrollPosition.X,
                rp.Y - panel.AutoScrollPosition.Y);
        }

        /// <summary>
        /// 入れ替えた時のインデックスを返す。
        /// </summary>
        public int PointToInsertIndex(int x, int y)
        {
            // x and y are screen coordinates, as DragEventArgs gives them; they are turned into
            // client and then scrolled coordinates before the flow sees them.
            Point p = panel.PointToClient(new Point(x, y));

            Point vp = PointToVertualClientPoint(p);

            return flow.PointToInsertIndex(vp);
        }

        public bool ContainsClientRectangle(DragEventArgs e)
        {
            Point p = panel.PointToClient(new Point(e.X, e.Y));

            // A point outside the client rectangle forces the effect to None and returns false.
            if (!panel.ClientRectangle.Contains(p))
            {
                e.Effect = DragDropEffects.None;
                return false;
            }

            return true;
        }

        /// <summary>
        /// 移動可能なら true を、不可能なら false を返す。
        /// </summary>
        public bool AllowDragDropMove(DragEventArgs e)
        {
            // Shift キー押下時
            if ((e.KeyState & 4) != 0
                && (e.AllowedEffect & DragDropEffects.Move) != 0)
            {
                e.Effect = DragDropEffects.Move;
            }
            else if ((e.AllowedEffect & DragDropEffects.Move) != 0)
            {
                e.Effect = DragDropEffects.Move;
            }
            else
            {
                // Only Move is ever granted; a source that offers only Copy or Link gets None and
                // false.
                e.Effect = DragDropEffects.None;
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// http://support.microsoft.com/kb/950366
        /// </summary>
        private bool IsFlowVertical()
        {
            Control.ControlCollection cc = panel.Controls;

            // The flow counts as vertical only when there are at least two children and each child
            // starts to the left of the previous child's right edge; a single child is treated as
            // horizontal.
            if (cc.Count < 2)
                return false;

            // Example: children with Right 100 then Left 0 pass the test (100 <= 0 is false), so
            // two stacked children count as vertical, while Right 100 then Left 106 stops at once
            // with false.
            for (int i = 1; i < cc.Count; ++i)
            {
                if (cc[i - 1].Right <= cc[i].Left)
                    return false;
            }

            return true;
        }

        private void panel_Paint(object sender, PaintEventArgs e)
        {
            // Drawing is handed to whichever flow the last Layout built.
            flow.Draw(e);
        }

        private void ExFlowLayoutPanel_HandleDestroyed(object sender, EventArgs e)
        {
            // Once the handle is gone, the helper unhooks itself so the panel no longer calls into
            // it.
            this.Dispose();
        }

        private void Recreate(object sender, LayoutEventArgs e)
        {
            // Throwing here raises the exception from inside the panel's Layout event.
            if (!(panel.FlowDirection == FlowDirection.LeftToRight
                && panel.RightToLeft == RightToLeft.No))
            {
                throw new NotSupportedException(
                    "FlowDirection.LeftToRight, RightToLeft.No 以外は未対応です");
            }

            // Every layout pass, including one caused by adding, removing or resizing a child,
            // throws away the old flow and builds a new one, so cells and the source position
            // always match the current children.
            if (flow != null)
                flow.Dispose();

            flow = this.CreateFlow();
        }

        #region IDisposable メンバ

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    if (panel != null)
                    {
                        // Removing with new delegate instances works because delegates compare
                        // equal when their target and method match.
                        panel.Layout -=
                            new LayoutEventHandler(Recreate);
                        panel.HandleDestroyed -=
                            new EventHandler(ExFlowLayoutPanel_HandleDestroyed);
                        panel.Paint -=
                            new PaintEventHandler(panel_Paint);

                        // Repaints the panel without this helper's Paint handler, so whatever the
                        // flow drew is cleared.
                        panel.Refresh();
                        panel = null;
                    }

                    if (flow != null)
                    {
                        flow.Dispose();
                        flow = null;
                    }
                }
            }
            disposed = true;
        }

        ~FlowLayoutDragDropSupport()
        {
            this.Dispose(false);
        }

        #endregion
    }
}
