/*
 * Draws a filled black marker, horizontal or vertical, that shows where a dragged control would be
 * inserted. Move stores the target location and length and asks the control to repaint. It
 * rebuilds the GraphicsPath only when the length changes, because the path is built at the origin
 * and shifted into place by Draw on each paint. Erase only hides the marker. Draw, called from a
 * Paint handler, adds a scroll offset to the stored location. Dispose releases the cached path.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace FENDAZA
{
    /// <summary>
    /// beamを描画するクラス
    /// </summary>
    public sealed class Beam : IDisposable
    {
        public enum BeamDirection
        {
            /// <summary>
            /// 縦線
            /// </summary>
            Vertical,

            /// <summary>
            /// 横線
            /// </summary>
            Horizontal
        }

        /// <summary>
        /// Built at the origin for the current length and never moved itself; Draw works on a
        /// translated clone, so one path serves every location of the same length.
        /// </summary>
        private GraphicsPath beam;    // 挿入位置表示用のビーム

        /// <summary>
        /// Fixed by the constructor; it picks CreateHBeam or CreateVBeam whenever the path is
        /// rebuilt.
        /// </summary>
        private BeamDirection direction;	// beamを垂直/水平に設定する
        private Point location;                   // beamの現在位置
        private int length;                           // beamの長さ
        /// <summary>
        /// Starts true, so the first Move does not need the hidden-to-shown refresh path.
        /// </summary>
        private bool visible;                          // beamを表示する？

        private bool disposed;

        /// <summary>
        /// Beam
        /// </summary>
        /// <param name="direction">beamの向き</param>
        public Beam(BeamDirection direction)
        {
            this.direction = direction;
            visible = true;
        }

        /// <summary>
        /// 与えられたlocationへ、lengthの長さのbeamを移動して表示します。
        /// </summary>
        /// <param name="location">Beamの描画開始座標</param>
        /// <param name="length">Beamの長さ</param>
        /// <param name="control">対象コントロール</param>
        public void Move(Point location, int length, Control control)
        {
            // Skips the repaint when nothing moved, so repeated calls with the same position do
            // not force a Refresh each time; only a hidden beam is brought back.
            if (this.location == location && this.length == length)
            {
                if (!visible)
                {
                    visible = true;
                    control.Refresh();
                }

                return;
            }
            visible = true;

            // Location and length start at (0,0) and 0, so no path is built until a call passes a
            // length different from the stored one; until then Draw finds a null path and draws
            // nothing.
            if (this.length == length)
            {
                this.location = location;
                control.Refresh();
            }
            else
            {
                this.location = location;
                this.length = length;

                // The old path is disposed before being replaced so its GDI+ resources are not
                // left to the finalizer.
                if (beam != null)
                {
                    beam.Dispose();
                    beam = null;
                }
                if (direction == BeamDirection.Horizontal)
                    beam = CreateHBeam(length);
                else
                    beam = CreateVBeam(length);

                control.Refresh();
            }
        }
        /// <summary>
        /// beamを非表示にします。
        /// </summary>
        /// <param name="control">対象コントロール</param>
        public void Erase(Control control)
        {
            visible = false;
            control.Refresh();
        }

        /// <summary>
        /// diff is added to the stored location; FlowBase passes AutoScrollPosition, which is zero
        /// or negative, so with the content scrolled down 100 px a beam stored at y=120 is painted
        /// at y=20.
        /// </summary>
        public void Draw(PaintEventArgs e, Point diff)
        {
            if (beam != null && visible)
            {
                // Cloning keeps the cached path at the origin; transforming it directly would
                // shift it again on every paint.
                using (var path = (GraphicsPath)beam.Clone())
                {
                    using (Matrix matrix = new Matrix())
                    {
                        matrix.Translate(location.X + diff.X, location.Y + diff.Y);
                        path.Transform(matrix);
                    }

                    e.Graphics.FillPath(Brushes.Black, path);
                }
            }
        }

        /// <summary>
        /// beamの描画設定
        /// </summary>
        /// <param name="length">beamの長さ</param>
        /// <returns>グラフィックパス</returns>
        private static GraphicsPath CreateHBeam(int length)
        {
            Point[] p = {new Point(2,2),
                                new Point(0,4),
                                new Point(0,-3),
                                new Point(3,0),
                                new Point(-3,0),
                                new Point(0,-3),
                                new Point(0,4),
                                new Point(-3,1)};
            // Only the last four points are shifted, so the first four stay at x=0 and the last
            // four sit length pixels along x; with length 50 the point (-3,0) becomes (47,0).
            for (int i = 4; i < p.Length; i++)
                p[i].X += length;

            GraphicsPath g =
                new GraphicsPath(FillMode.Winding);
            g.AddPolygon(p);
            g.CloseAllFigures();
            return g;
        }
        /// <summary>
        /// beamの描画設定
        /// </summary>
        /// <param name="length">beamの長さ</param>
        /// <returns>グラフィックパス</returns>
        private static GraphicsPath CreateVBeam(int length)
        {
            Point[] p = {new Point(0,2),
                                new Point(-2,0),
                                new Point(4,0),
                                new Point(2,2),
                                new Point(2,-3),
                                new Point(5,0),
                                new Point(-3,0),
                                new Point(0,-3)};
            // Same as the horizontal case along y: with length 20 the point (2,-3) becomes (2,17),
            // while the first four points stay at the top end.
            for (int i = 4; i < p.Length; i++)
                p[i].Y += length;

            GraphicsPath g =
                new GraphicsPath(FillMode.Winding);
            g.AddPolygon(p);
            g.CloseAllFigures();
            return g;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// The flag makes repeated calls harmless; from the finalizer (disposing false) the managed
        /// path is not touched.
        /// </summary>
        private void Dispose(bool disposing)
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
        ~Beam()
        {
            Dispose(false);
        }
    }
}
