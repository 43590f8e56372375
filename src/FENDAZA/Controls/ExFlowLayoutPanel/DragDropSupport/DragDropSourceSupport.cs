/*
 * Tracks a mouse press on a source control, decides when the pointer has moved far enough to count
 * as a drag, and then supplies custom cursors for move, copy and no-drop feedback while the drag
 * runs. The constructor records a box the size of the system drag size, centred on the press
 * point. IsDragDrop reports a drag once a left-button move leaves that box. Both IsDragDrop and
 * GiveFeedback build the cursor set from the control the first time either one needs it. Disposing
 * restores the default cursor and releases the cursor set if one was built.
 */
namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// ドラッグドロップ関係の機能を提供します。
    /// </summary>
    public sealed class DragDropSourceSupport:IDisposable
    {
        private Control control;
        private Rectangle dragBoxFromMouseDown = new Rectangle();
        /// <summary>
        /// Null until IsDragDrop first confirms a drag or GiveFeedback runs, and set back to null
        /// by Dispose.
        /// </summary>
        private CursorSet cursorSet;

        private bool disposed = false;

        /// <summary>
        /// インスタンスを初期化します。
        /// </summary>
        /// <param name="c">この参照インスタンスが DragSource を実装している必要がある。</param>
        public DragDropSourceSupport(Control c,MouseEventArgs e)
        {
            control = c;

            Size dragSize = SystemInformation.DragSize;
            // Centres the box on the press point: with a 4x4 drag size and a press at (10,10), the
            // box starts at (8,8), so moves that stay within 8..11 on both axes are still treated
            // as a click.
            Point p = new Point(e.X - dragSize.Width / 2, e.Y - dragSize.Height / 2);
            dragBoxFromMouseDown = new Rectangle(p, dragSize);
        }

        /// <summary>
        /// DragDrop中なら true を、DragDrop中でないなら false を返す。
        /// </summary>
        public bool IsDragDrop(MouseEventArgs e)
        {
            // Any button state without Left, or a pointer still inside the box, returns false; a
            // right-button move never starts a drag.
            if (!((e.Button & MouseButtons.Left) != 0
                && (dragBoxFromMouseDown != Rectangle.Empty)
                && (!dragBoxFromMouseDown.Contains(e.X, e.Y))))
            {
                return false;
            }

            // Cursors are only built once a drag is confirmed, so a plain click creates none.
            if (cursorSet == null)
                CreateCursor();
      
            return true;
        }

        /// <summary>
        /// マウスカーソルを変更する処理です。
        /// </summary>
        public void GiveFeedback(GiveFeedbackEventArgs e)
        {
            if (cursorSet == null)
                CreateCursor();

            // Move is tested before Copy, so an effect carrying both flags shows the move cursor;
            // any other non-None effect, such as Link alone, leaves the default cursors in use.
            if ((e.Effect & DragDropEffects.Move) != 0)
            {
                e.UseDefaultCursors = false;
                Cursor.Current = cursorSet.Move;
            }
            else if ((e.Effect & DragDropEffects.Copy) != 0)
            {
                e.UseDefaultCursors = false;
                Cursor.Current = cursorSet.Copy;
            }
            else if (e.Effect == DragDropEffects.None)
            {
                e.UseDefaultCursors = false;
                Cursor.Current = cursorSet.None;
            }
        }

        public void QueryContinueDrag(QueryContinueDragEventArgs e)
        {
        }

        private void CreateCursor()
        {
            cursorSet = DragDropCursor.ConvertToCursor(control);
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
                    if (cursorSet != null)
                    {
                        // Puts the default cursor back before the custom cursors are disposed, so
                        // a released cursor does not stay on screen.
                        Cursor.Current = Cursors.Default;
                        cursorSet.Dispose();
                        cursorSet = null;
                    }
                }
            }
            // Set on the finalizer path as well, where nothing is released.
            disposed = true;
        }

        ~DragDropSourceSupport()
        {
            this.Dispose(false);
        }

        #endregion
    }
}
