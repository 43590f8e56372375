/*
 * A check box that can be dragged. Any mouse press creates a DragDropSourceSupport, and a
 * left-button move that leaves the drag box starts DoDragDrop with the box's text and the control
 * itself. Releasing the button, or finishing the drag, disposes that helper. IsSource is true only
 * while DoDragDrop runs. Feedback and continue-drag events go on to the helper while it exists.
 */
namespace FENDAZA.Controls.ExFlowLayoutPanel
{
    using System.Windows.Forms;
    using FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport;
using System.ComponentModel;

    public class DropSourceCheckBox : CheckBox, IDragSource
    {
        private DragDropSourceSupport dragDropSourceSupport;

        private IContainer components = null;

        public DropSourceCheckBox()
            : base()
        {
            InitializeComponent();
        }

        public bool IsSource
        {
            get
            {
                return isSource;
            }
        }

        private bool isSource=false;


        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            // Every press, with any button, records a new drag box at the press point; IsDragDrop
            // later checks for the left button.
            dragDropSourceSupport = new DragDropSourceSupport(this, e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);

            if (dragDropSourceSupport != null)
            {
                dragDropSourceSupport.Dispose();
                dragDropSourceSupport = null;
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (dragDropSourceSupport == null
                || !dragDropSourceSupport.IsDragDrop(e))
            {
                return;
            }

            // The data carries both the check box text and the control itself, so a target can
            // read plain text or the dragged control.
            DataObject data = new DataObject();
            data.SetText(this.Text);
            data.SetData(this);

            // DoDragDrop does not return until the drop or cancel, so isSource stays true for the
            // whole drag.
            isSource = true;
            this.DoDragDrop(data, DragDropEffects.All);
            isSource = false;

            // The helper is released after each drag, so starting another drag needs a fresh
            // press.
            if (dragDropSourceSupport != null)
            {
                dragDropSourceSupport.Dispose();
                dragDropSourceSupport = null;
            }
        }

        protected override void OnGiveFeedback(GiveFeedbackEventArgs e)
        {
            base.OnGiveFeedback(e);

            if (dragDropSourceSupport != null)
                dragDropSourceSupport.GiveFeedback(e);
        }

        protected override void OnQueryContinueDrag(QueryContinueDragEventArgs e)
        {
            base.OnQueryContinueDrag(e);

            if (dragDropSourceSupport != null)
                dragDropSourceSupport.QueryContinueDrag(e);
        }

        public override string ToString()
        {
            // Adds the location, so each check box in the panel prints differently.
            return base.ToString() + this.Location.ToString();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
    }
}
