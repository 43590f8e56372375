/*
 * Handles drops into a panel whose children stand in one column. It builds one cell per child,
 * each as wide as the panel's display area, and finds the cell under the pointer by binary search.
 * The pointer position then becomes an insert index, together with a horizontal beam drawn in the
 * gap where the drop would land. An index i means before child i, and the child count means after
 * the last child. The two positions directly before and after the dragged child return OnSource
 * and erase the beam, since inserting there leaves the order unchanged. Each cell works out its
 * beam's y from its rectangle and the children's margins and sends it back through
 * FlowBase.MoveBeam.
 */
namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    using System;
    using System.Diagnostics;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// FlowDirection が TopDown 時のドラッグドロップの機能を提供します。
    /// </summary>
    public sealed class VerticalFlow:FlowBase
    {
        /// <summary>
        /// Kept in child order, so cell i wraps panel.Controls[i].
        /// </summary>
        private Cell[] cellArray;
  
        /// <summary>
        /// インスタンスを初期化する。
        /// </summary>
        public VerticalFlow(FlowLayoutPanel panel):base(panel)
        {
            this.CreateTable();
            beam = new Beam(Beam.BeamDirection.Horizontal);
        }

        /// <summary>
        /// FlowLayoutPanel 内の point をもとに、挿入位置を計算する。
        /// Source上なら -3 を戻り値として返す
        /// </summary>
        public override int PointToInsertIndex(Point p)
        {
            // A result at or past the array end is passed through unchanged, and MoveBeam then
            // places the beam after the last cell.
            int index = CompareRectangleWithPoint.BinarySearch(cellArray, p);

            if (index < cellArray.Length)
            {
                index = cellArray[index].PointToInsertIndex(p,
                    panel.AutoScrollPosition.Y);
            }

            // 入れ替え先が Drag 開始コントロール(Source)の位置なら -3 を戻す
            if (index == sourceIndex || index == sourceIndex + 1)
            {
                // Example: with the source at index 2, results 2 and 3 both land here, because
                // inserting before or after itself moves nothing.
                beam.Erase(panel);
                return OnSource;
            }
            else
            {
                this.MoveBeam(index);
                return index;
            }
        }

        private void MoveBeam(int position)
        {
            // Position 0 draws the beam above the first cell, a position at or past Length draws
            // it below the last, and position 2 draws it in the gap between cells 1 and 2.
            if (position == 0)
            {
                cellArray[0].MoveBeamFront(this);
                return;
            }
            else if (cellArray.Length <= position)
            {
                cellArray[cellArray.Length - 1].MoveBeamBack(this);
                return;
            }

            cellArray[position - 1].MoveBeamCellGap(cellArray[position], this);
        }

        /// <summary>
        /// ドロップ可能位置を判別するためのクラスです。
        /// </summary>
        sealed class VCell : Cell, IComparablePoint
        {
            public VCell(int index, Control c, VerticalFlow verticalFlow)
                : base(index, c, verticalFlow)
            {
                // Widened to the display width, so a pointer beside a narrow child still falls in
                // that child's row.
                rectangle.Width = verticalFlow.panel.DisplayRectangle.Width;
            }

            /// <summary>
            /// 挿入位置を計算する。
            /// </summary>
            /// <param name="diffY">VerticalScroll.Value</param>
            public override int PointToInsertIndex(Point p, int diffY)
            {
                // Midpoint of the child in the same scrolled coordinates as p: Top 40, Height 20
                // and a scroll position of -100 give 10 + 40 + 100 = 150, so p.Y 149 inserts
                // before this child and 150 after it.
                int halfTop = (control.Bounds.Height / 2
                    + control.Bounds.Top - diffY);

                if (p.Y < halfTop)
                    return index;
                else
                    return index + 1;
            }

            #region IComparablePoint メンバ

            /// <summary>
            /// p の位置が、このセルの上か内か下かを返す。
            /// </summary>
            public override int ComparePoint(Point p)
            {
                // Top is inclusive and Bottom exclusive, so a point on a shared edge matches only
                // the lower cell.
                if (p.Y < rectangle.Top)
                    return -1;
                else if (rectangle.Bottom <= p.Y)
                    return 1;
                else
                    return 0;
            }

            #endregion

            public override void MoveBeamCellGap(Cell nextCell, FlowBase flowBase)
            {
                // Centres the beam in the gap between the two children: a control bottom of 60
                // with bottom and top margins of 3 each gives y = 63.
                int y = this.ControlBottom + (control.Margin.Bottom
                    + nextCell.Control.Margin.Top) / 2;
                this.MoveBeam(flowBase, y);
            }

            public override void MoveBeamFront(FlowBase flowBase)
            {
                // The rectangle's top includes the top margin, so half of that margin puts the
                // beam in the middle of the space above the first child.
                int y = rectangle.Top + control.Margin.Top / 2;
                this.MoveBeam(flowBase, y);
            }

            public override void MoveBeamBack(FlowBase flowBase)
            {
                int y = this.ControlBottom + control.Margin.Bottom / 2;
                this.MoveBeam(flowBase, y);
            }

            private void MoveBeam(FlowBase flowBase, int y)
            {
                flowBase.MoveBeam(this.BeamLeft, y, this.BeamWidth);
            }

            private int BeamLeft
            {
                get
                {
                    // Insets the beam 2 pixels from each side; a 200-pixel-wide cell gets a
                    // 196-pixel beam.
                    return rectangle.Left + 2;
                }
            }

            private int BeamWidth
            {
                get
                {
                    return rectangle.Width - 4;
                }
            }

            private int ControlBottom
            {
                get
                {
                    // The rectangle starts at the top of the margin area, so the child's bottom is
                    // its top margin plus its height below that point.
                    return rectangle.Top
                        + control.Margin.Top + control.Height;
                }
            }
        }

        protected override void PaintCell(PaintEventArgs e)
        {
        }

        private void CreateTable()
        {
            // MoveBeam reads cellArray[0] and cellArray[Length - 1], so at least one child is
            // needed; the panel helper only builds this flow when IsFlowVertical finds two or more
            // children.
            Debug.Assert(1 <= panel.Controls.Count);

            cellArray = new Cell[panel.Controls.Count];

            for (int i = 0; i < panel.Controls.Count; ++i)
            {
                cellArray[i] = new VCell(i, panel.Controls[i], this);
                // If several cells report IsOnSource, the last one wins; if none does, sourceIndex
                // keeps the value FlowBase gave it.
                if (cellArray[i].IsOnSource)
                {
                    sourceIndex = i;
                }
            }
        }
    }
}
