using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;

namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    /// <summary>
    /// 指定コントロールからCursorを作成するクラス
    /// </summary>
    public static class DragDropCursor
    {
        private const int DefaultCursorWidth = 12;
        private const int DefaultCursorHeight = 16;

        /// <summary>
        /// Controlから、Cursorを作成する
        /// </summary>
        /// <param name="c">作成の元となるコントロール</param>
        /// <returns>ドラッグ中のカーソル</returns>
        public static CursorSet ConvertToCursor(Control c)
        {
            // Stopアイコンとカーソルを合成
            Bitmap stop = Properties.Resources.Stop;
            // Magenta pixels in the resource bitmaps become transparent.
            stop.MakeTransparent(Color.Magenta);
            Bitmap plus = Properties.Resources.Plus;
            plus.MakeTransparent(Color.Magenta);
            // The canvas leaves room past the control image for the arrow cursor and the plus or
            // stop badge, and is at least twice the badge's offset and size, so the badge drawn
            // below and right of the centre always fits.
            Bitmap canvas = new Bitmap(Math.Max(c.Bounds.Width + plus.Width + DefaultCursorWidth, 2 * (plus.Width + DefaultCursorWidth)), Math.Max(c.Bounds.Height + plus.Height + DefaultCursorHeight, 2 * (plus.Height + DefaultCursorHeight)), System.Drawing.Imaging.PixelFormat.Format32bppArgb);

            c.DrawToBitmap(canvas, new Rectangle(Point.Empty, c.Bounds.Size));

            // 全体を半透明にする
            for (int y = 0; y < c.Bounds.Height; y++)
            {
                for (int x = 0; x < c.Bounds.Width; x++)
                {
                    // Alpha 200 of 255 makes the control image about 78% opaque.
                    Color col = Color.FromArgb(200, canvas.GetPixel(x, y));
                    canvas.SetPixel(x, y, col);
                }
            }

            CursorSet result = new CursorSet();
            using (var g = Graphics.FromImage(canvas))
            {
                // The arrow is drawn at the canvas centre, so it ends up on top of the control
                // image.
                Point cursorPoint = new Point(canvas.Width / 2, canvas.Height / 2);
                Cursors.Default.Draw(g, new Rectangle(cursorPoint, Cursors.Default.Size));
                // The Move cursor is taken before any badge is drawn on the canvas.
                result.MoveIcon = canvas.GetHicon();
                result.Move = new Cursor(result.MoveIcon);

                // The plus badge goes on a copy so the Stop badge drawn next is not combined with
                // it.
                using (var bitmap = (Bitmap)canvas.Clone())
                {
                    using (var g2 = Graphics.FromImage(bitmap))
                    {
                        // Both badges sit one default cursor size below and right of the arrow
                        // tip; the Stop badge reuses this shifted point.
                        cursorPoint.Offset(DefaultCursorWidth, DefaultCursorHeight);
                        g2.DrawImageUnscaled(plus, cursorPoint);
                    }

                    result.CopyIcon = bitmap.GetHicon();
                    result.Copy = new Cursor(result.CopyIcon);
                }
                {
                    g.DrawImageUnscaled(stop, cursorPoint);
                    result.NoneIcon = canvas.GetHicon();
                    result.None = new Cursor(result.NoneIcon);
                }
            }

            // The icon handles are copies, so the source bitmaps can be disposed here; the
            // CursorSet destroys the handles.
            plus.Dispose();
            stop.Dispose();
            canvas.Dispose();
            return result;
        }
    }
    /// <summary>
    /// Holds the Move, Copy and None cursors from one conversion; disposing it disposes all three
    /// and destroys their icon handles, which a Cursor made from a handle does not own.
    /// </summary>
    public sealed class CursorSet : IDisposable
    {
        public Cursor Move;
        public Cursor Copy;
        public Cursor None;
        internal IntPtr MoveIcon;
        internal IntPtr CopyIcon;
        internal IntPtr NoneIcon;

        [DllImport("user32.dll")]
        private static extern bool DestroyIcon(IntPtr handle);

        private bool disposed;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        private void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    if (Move != null) Move.Dispose();
                    if (Copy != null) Copy.Dispose();
                    if (None != null) None.Dispose();
                    // Only Windows hands out icon handles that DestroyIcon releases.
                    if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                    {
                        DestroyIcon(MoveIcon);
                        DestroyIcon(CopyIcon);
                        DestroyIcon(NoneIcon);
                    }
                }
            }
            disposed = true;
        }
        ~CursorSet()
        {
            Dispose(false);
        }
    }
}
