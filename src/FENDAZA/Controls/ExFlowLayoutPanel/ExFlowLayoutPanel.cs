/*
 * A FlowLayoutPanel whose DropSourceCheckBox children can be reordered by drag and drop. DragEnter
 * creates a FlowLayoutDragDropSupport when the data carries such a child. DragOver scrolls near
 * the edges and updates the insertion index and marker. DragDrop computes the final index,
 * disposes the support object and moves the child with SetChildIndex. Around the move it raises
 * the cancelable ChildIndexChanging and then ChildIndexChanged; DragLeave disposes the support
 * object when the drag leaves without dropping.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics;
using System.ComponentModel;
using System.Drawing.Drawing2D;
using FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport;

namespace FENDAZA.Controls.ExFlowLayoutPanel
{
    /// <summary>
    /// 自作のFlowLayoutPanelクラスです。
    /// </summary>
    public class ExFlowLayoutPanel : FlowLayoutPanel
    {
        /// <summary>
        /// idx is the child's current index and new_idx the index it will take after removal is
        /// accounted for; setting Cancel leaves the order unchanged.
        /// </summary>
        public delegate void ChildIndexChangingEventHandler(object sender, int idx, int new_idx, CancelEventArgs e);

        /// <summary>
        /// 子Controlの並び順が変更されるときに発生する
        /// </summary>
        public event ChildIndexChangingEventHandler ChildIndexChanging;

        protected virtual void OnChildIndexChanging(int idx, int new_idx, CancelEventArgs e)
        {
            if (ChildIndexChanging != null)
            {
                ChildIndexChanging(this, idx, new_idx, e);
            }
        }

        public delegate void ChildIndexChangedEventHandler(object sender, EventArgs e);

        /// <summary>
        /// 子Controlの並び順が変更されたときに発生する
        /// </summary>
        public event ChildIndexChangedEventHandler ChildIndexChanged;

        protected virtual void OnChildIndexChanged()
        {
            if (ChildIndexChanged != null)
            {
                ChildIndexChanged(this, new EventArgs());
            }
        }

        /// <summary>
        /// Non-null only during a drag that carries a DropSourceCheckBox over this panel.
        /// </summary>
        public FlowLayoutDragDropSupport fdds = null;

        /// <summary>
        /// 必要なデザイナ変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public ExFlowLayoutPanel()
        {
            InitializeComponent();
        }

        protected override void OnDragEnter(DragEventArgs e)
        {
            base.OnDragEnter(e);
            // Other data gets no support object, so later drag-over events return early.
            if (e.Data.GetDataPresent(typeof(DropSourceCheckBox)) == false)
            {
                return;
            }

            fdds = new FlowLayoutDragDropSupport(this);
        }

        protected override void OnDragLeave(EventArgs e)
        {
            base.OnDragLeave(e);
            if (fdds != null)
            {
                fdds.Dispose();
                fdds = null;
            }
        }

        protected override void OnDragOver(DragEventArgs e)
        {
            base.OnDragOver(e);

            // No support object means the drag carries no DropSourceCheckBox.
            if (fdds == null || !fdds.ContainsClientRectangle(e))
            {
                return;
            }

            // e.X and e.Y are screen coordinates; Scroll converts them itself.
            DragDropScroll.Scroll(this, e.X, e.Y);
            if (e.Data.GetDataPresent(typeof(DropSourceCheckBox))==false)
            {
                e.Effect = DragDropEffects.None;

                return;
            }

            // ドラッグしているのがChild

            if (fdds.AllowDragDropMove(e) == false)
            {
                // When the move is not allowed no index is computed.
                return;
            }


            // The index is discarded here; the call is made for its effect on the marker.
            fdds.PointToInsertIndex(e.X, e.Y);
        }

        protected override void OnDragDrop(DragEventArgs e)
        {
            base.OnDragDrop(e);

            if (e.Data.GetDataPresent(typeof(DropSourceCheckBox)) == false)
            {
                return;
            }

            // Only a Move drop reorders; Copy, Link or None effects end here, releasing the drag
            // support object, since no drag-leave follows a drop.
            if (e.Effect != DragDropEffects.Move)
            {
                fdds.Dispose();
                fdds = null;
                return;
            }

            // The index is taken before disposing, while the support object still exists.
            int idx = fdds.PointToInsertIndex(e.X, e.Y);
            fdds.Dispose();
            fdds = null;

            // Negative covers NotContain and OnSource, so no reorder happens and the drop reports
            // no effect.
            if (idx < 0)
            {
                e.Effect = DragDropEffects.None;
                this.Refresh();
                return;
            }

            DropSourceCheckBox child = (DropSourceCheckBox)e.Data.GetData(typeof(DropSourceCheckBox));
            // A child from another parent is not added here; only the repaint below runs.
            if (this == child.Parent)
            {
                int oidx = this.Controls.GetChildIndex(child);
                // The index counts the child still in place; moving it later frees its old slot.
                // With the child at 1 and a drop before child 4, idx 4 becomes 3.
                if (oidx < idx)
                {
                    idx--;
                }

                CancelEventArgs ce = new CancelEventArgs();
                this.OnChildIndexChanging(oidx, idx, ce);
                if (ce.Cancel)
                {
                    e.Effect = DragDropEffects.None;
                    this.Refresh();
                    return;
                }
                // Suspending layout makes the index change cause one relayout, at ResumeLayout.
                this.SuspendLayout();
                this.Controls.SetChildIndex(child, idx);
                this.ResumeLayout();

                // Raised only after the new order is in place.
                this.OnChildIndexChanged();
            }
            // Repaints to remove the marker drawn during the drag.
            this.Refresh();

        }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            // Writes the display rectangle to debug output on each click.
            Debug.WriteLine(this.DisplayRectangle.ToString());
        }
        public override string ToString()
        {
            return "{AutoScrollPosition: " + this.AutoScrollPosition.ToString()
                + "}, {DisplayRectangle :" + this.DisplayRectangle.ToString() + "}";
        }
        /// <summary>
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージ リソースが破棄される場合 true、破棄されない場合は false です。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region コンポーネント デザイナで生成されたコード
        /// <summary>
        /// デザイナ サポートに必要なメソッドです。このメソッドの内容を
        /// コード エディタで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
        #endregion
    }
}
