/*
 * Maps a drag position to an insertion index in a left-to-right FlowLayoutPanel by building a
 * table of rows of cells from the children at construction. A child whose left edge is at or right
 * of the previous child's right edge joins the current row; any other child starts a new row below
 * it. PointToInsertIndex finds the row and then the cell by binary search, chooses before or after
 * by the control's centre and moves the vertical beam to the gap. When the drop would leave the
 * dragged control where it is, it hides the beam and returns OnSource. The table is a snapshot, so
 * a layout change needs a new instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    public sealed class HorizontalFlow : FlowBase
    {
        /// <summary>
        /// Rows in top-to-bottom order; each starts at the previous row's bottom, so the rows cover
        /// the panel height without gaps.
        /// </summary>
        private List<Row> rowList;
        /// <summary>
        /// One cell per child, indexed like panel.Controls.
        /// </summary>
        private Cell[] cellArray;

        #region Row
        private sealed class Row : IComparablePoint
        {
            private Rectangle rectangle;
            private List<Cell> cellList;

            public int Bottom { get { return rectangle.Bottom; } }

            /// <summary>
            /// The first row starts at its own cell's top instead of a previous bottom.
            /// </summary>
            public Row(Cell cell, int width)
                : this(cell, width, cell.Top)
            {
            }
            public Row(Cell cell, int width, int prevBottom)
            {
                cellList = new List<Cell>();
                cellList.Add(cell);
                // The row spans the display width starting at its first cell's left, and from the
                // previous row's bottom down to this cell's bottom, so the gap above the cells
                // belongs to this row.
                rectangle = new Rectangle(cell.Left, prevBottom, width, cell.Bottom - prevBottom);
            }

            public void Add(Cell cell)
            {
                cellList.Add(cell);
                // A taller cell grows the row upward and downward, so the row always encloses all
                // of its cells.
                if (cell.Top < rectangle.Top)
                {
                    rectangle.Height += rectangle.Y - cell.Top;
                    rectangle.Y = cell.Top;
                }
                if (rectangle.Bottom < cell.Bottom)
                {
                    rectangle.Height = cell.Bottom - rectangle.Y;
                }
            }

            public void Fit()
            {
                // Stretching the last cell to the row's right edge makes a point right of the last
                // control still hit that cell, whose centre test then gives index + 1.
                cellList[cellList.Count - 1].Right = rectangle.Right;
                // Every cell takes the full row height so any y inside the row falls inside a
                // cell; Top is set first because the Bottom setter keeps Y.
                cellList.ForEach(delegate(Cell cell) { cell.Top = rectangle.Top; cell.Bottom = rectangle.Bottom; });
            }

            [Conditional("PAINT")]
            public void PaintCell(PaintEventArgs e, Point autoScrollPosition)
            {
                foreach (var cell in cellList)
                {
                    cell.PaintCell(e, autoScrollPosition);
                }
            }

            /// <summary>
            /// 与えられた座標からキャッシュテーブルからの挿入位置を指定する
            /// </summary>
            /// <param name="p">指定する座標</param>
            /// <param name="horizontalFlow">指定するhorizontalFlow</param>
            /// <returns>挿入位置。OnSourceはドラッグ中のコントロールの位置する場所</returns>
            public int PointToInsertIndex(Point p, HorizontalFlow horizontalFlow)
            {
                // Returns cellList.Count only when the point lies beyond the row's right edge.
                int i = CompareRectangleWithPoint.BinarySearch<Cell>(cellList, p);

                // 行の中にある
                if (i < cellList.Count)
                {
                    // 列から値を求める
                    i = cellList[i].PointToInsertIndex(p, horizontalFlow.panel.AutoScrollPosition.X);
                }
                else
                {
                    // Past the row's last cell: insert after it.
                    i = cellList[cellList.Count - 1].ControlIndex + 1;
                }

                // ドラッグしているコントロールの位置する場所なら……
                if (i == horizontalFlow.sourceIndex || i == horizontalFlow.sourceIndex + 1)
                {
                    // Index equal to the source or one after it would leave the order unchanged:
                    // with the dragged control at 3, the right half of cell 2 gives 3 and the left
                    // half of cell 4 gives 4, both OnSource.
                    horizontalFlow.beam.Erase(horizontalFlow.panel);
                    return HorizontalFlow.OnSource;
                }

                // 行からなる挿入位置Beamを計算
                MoveBeam(i, horizontalFlow);

                return i;
            }

            /// <summary>
            /// cellを含みある行から挿入位置を計算し、beamを移動する
            /// </summary>
            /// <param name="position">通常の挿入位置</param>
            /// <param name="horizontalFlow"></param>
            private void MoveBeam(int position, HorizontalFlow horizontalFlow)
            {
                /* 見つかったCell位置について
                 *  cell1  cell2 ... cellNの位置について、
                 *  １：|  cell1 cell2 ... cellN
                 *  ２：cell1 cell2 ... cellN  |
                 *  ３：cell1  |  cell2 ... cellN
                 */

                if (cellList[0].ControlIndex == position)
                {
                    // １の場合
                    cellList[0].MoveBeamFront(horizontalFlow);
                }
                else if (cellList[cellList.Count - 1].ControlIndex < position)
                {
                    // ２の場合
                    cellList[cellList.Count - 1].MoveBeamBack(horizontalFlow);
                }
                else
                {
                    //３の場合　それ以外
                    int op = position - cellList[0].ControlIndex;

                    // op counts from the row's first index: in a row holding indices 5 to 8,
                    // position 7 gives op 2, so the beam goes between cellList[1] (index 6) and
                    // cellList[2] (index 7).
                    cellList[op - 1].MoveBeamCellGap(cellList[op], horizontalFlow);
                }
            }

            public int ComparePoint(Point p)
            {
                // Rows are compared on y only, so any x within the row's vertical band counts as
                // inside.
                if (p.Y < rectangle.Top)
                    return -1;
                else if (rectangle.Bottom <= p.Y)
                    return 1;
                else
                    return 0;
            }
        }
        #endregion

        /// <summary>
        /// Controlを含む、操作を行うStructure
        /// </summary>
        private sealed class HCell : Cell, IComparablePoint
        {
            public HCell(int index, Control c, FlowBase flowBase)
                : base(index, c, flowBase)
            {
            }

            /// <summary>
            /// Bounds are client coordinates; subtracting diffX (zero or negative) turns the centre
            /// into virtual coordinates. Scrolled right 50 px, a control at x=10 and 80 wide has
            /// its centre at 100.
            /// </summary>
            public override int PointToInsertIndex(Point p, int diffX)
            {
                // ドラッグアウトしない限りHCellにはヒットしないと考える
                int centralPoint = control.Bounds.Width / 2 + control.Bounds.Left - diffX;

                // コントロールの真ん中より前だったら…
                if (p.X < centralPoint)
                    return index;     // このコントロールのindexに挿入
                else
                    return index + 1; // このコントロールの奥に挿入
            }

            public override int ComparePoint(Point p)
            {
                // Compared on x only, as the row has already matched the y.
                if (p.X < rectangle.Left)
                    return -1;
                else if (rectangle.Right <= p.X)
                    return 1;
                else
                    return 0;
            }

            public override void MoveBeamCellGap(Cell rightCell, FlowBase flowBase)
            {
                // Places the beam halfway through the two facing margins: a control ending at 100
                // with right and left margins of 3 gives x=103.
                int x = ControlRight + (Control.Margin.Right + rightCell.Control.Margin.Left) / 2;
                MoveBeam(flowBase, x);
            }
            public override void MoveBeamFront(FlowBase flowBase)
            {
                // Half the left margin in from the cell's left edge, before the first control of
                // the row.
                int x = rectangle.Left + control.Margin.Left / 2;
                MoveBeam(flowBase, x);
            }
            public override void MoveBeamBack(FlowBase flowBase)
            {
                // Half the right margin after the control's right edge, which stays correct after
                // Fit widened the rectangle because ControlRight uses the control width.
                int x = ControlRight + control.Margin.Right / 2;
                MoveBeam(flowBase, x);
            }
            private void MoveBeam(FlowBase flowBase, int x)
            {
                flowBase.MoveBeam(x, BeamTop, BeamHeight);
            }
            #region プロパティ
            private int BeamTop
            {
                get
                {
                    // Keeps the beam 2 px inside the row's top and, with BeamHeight, 2 px inside
                    // its bottom.
                    return rectangle.Top + 2;
                }
            }
            private int BeamHeight
            {
                get
                {
                    return rectangle.Height - 4;
                }
            }
            private int ControlRight
            {
                get
                {
                    // The control's right edge in virtual coordinates, independent of the
                    // stretched cell width.
                    return rectangle.Left + control.Margin.Left + control.Width;
                }
            }
            #endregion
        }

        public HorizontalFlow(FlowLayoutPanel panel)
            : base(panel)
        {
            // The table is built before the beam exists; nothing in CreateTable uses the beam.
            CreateTable();
            // Vertical, because insertion gaps lie between controls side by side in a row.
            beam = new Beam(Beam.BeamDirection.Vertical);
        }
        public override int PointToInsertIndex(Point p)
        {
            // 与えられた行から列を求める
            int rowIndex = CompareRectangleWithPoint.BinarySearch<Row>(rowList, p);

            // すでに含まれている行
            if (rowIndex < rowList.Count)
            {
                // BinarySearch returns rowList.Count only when the point is below the last row, so
                // every other result is a row index.
                return rowList[rowIndex].PointToInsertIndex(p, this);
            }

            // 見つからなかった
            if (cellArray.Length == sourceIndex + 1)
            {
                // 見つからなかったし、ドラッグ中のコントロールが最後にあった場合
                beam.Erase(panel);
                // With the dragged control last, appending after it changes nothing.
                return HorizontalFlow.OnSource;
            }

            // 挿入位置表示用のビームをテーブルに描画
            cellArray[cellArray.Length - 1].MoveBeamBack(this);
            // Below all rows the drop appends, so the index is the child count.
            return cellArray.Length;
        }
        private void CreateTable()
        {
            // At least one child is needed for cellArray[0] and the first row.
            Debug.Assert(1 <= panel.Controls.Count);

            cellArray = new Cell[panel.Controls.Count];

            for (int idx = 0; idx < panel.Controls.Count; idx++)
            {
                cellArray[idx] = new HCell(idx, panel.Controls[idx], this);
                if (cellArray[idx].IsOnSource)
                {
                    // If more than one child reports IsSource, the last one found is kept.
                    sourceIndex = idx;
                }
            }

            // FlowLayoutPanelのFlowDirection,RightToLeftを意識して、行と列を作る
            // 行のある位置の横並びの列を作成する
            rowList = new List<Row>();

            // 第一行の開始
            rowList.Add(new Row(cellArray[0], panel.DisplayRectangle.Width));

            //付与されたコントロールの並び順にしたがう
            for (int idx = 1; idx < cellArray.Length; idx++)
            {
                Cell cell = cellArray[idx];

                // 前に付与されたCellより右にあれば…
                if (cellArray[idx - 1].Right <= cell.Left)
                {
                    // 前に付与されたControlとは同じ行なので
                    rowList[rowList.Count - 1].Add(cell);
                }
                else
                {
                    // 前に付与されたcontrolとは別の行なので……
                    rowList[rowList.Count - 1].Fit();

                    // 別の行として挿入開始
                    Row row = new Row(cell, panel.DisplayRectangle.Width, rowList[rowList.Count - 1].Bottom);

                    // The new row starts at the previous row's bottom after that row was fitted.
                    rowList.Add(row);
                }
            }
            // The last row is fitted here because the loop fits a row only when the next one
            // starts.
            rowList[rowList.Count - 1].Fit();
        }
        /// <summary>
        /// 各行のCellを描画する
        /// </summary>
        /// <param name="e">ペイントイベント</param>
        protected override void PaintCell(PaintEventArgs e)
        {
            foreach (Row r in rowList)
            {
                r.PaintCell(e, panel.AutoScrollPosition);
            }
        }
    }
}
