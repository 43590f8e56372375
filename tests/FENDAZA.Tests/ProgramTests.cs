/*
 * Builds the main window from three picture paths and checks what it holds: a drop-enabled,
 * auto-scrolling panel with one check box per file, and an editable record view with one page. It
 * also checks an image viewer showing the first file and where these sit relative to each other.
 */
using System.Linq;
using System.Windows.Forms;
using FENDAZA.Controls.ExFlowLayoutPanel;
using FENDAZA.Controls.ImageViewer;
using FENDAZA.MedicalRecordControl;
using Xunit;

namespace FENDAZA.Tests
{
    public class ProgramTests
    {
        [Fact]
        public void MainWindowHoldsThePanelTheRecordAndTheViewerFilledFromTheArguments()
        {
            string[] args = TestSupport.Pictures(3);
            using (Form form = Program.CreateMainForm(args))
            {
                // Showing the form and pumping messages creates handles and runs layout before
                // positions and contents are read.
                form.Show();
                Application.DoEvents();

                ExFlowLayoutPanel panel = form.Controls.OfType<ExFlowLayoutPanel>().Single();
                Assert.True(panel.AllowDrop);
                Assert.True(panel.AutoScroll);
                Assert.Equal(new[] { "fendaza-a.png", "fendaza-b.png", "fendaza-c.png" }, panel.Controls.OfType<DropSourceCheckBox>().Select(c => c.Text));

                MedicalRecordView view = form.Controls.OfType<MedicalRecordView>().Single();
                view.Refresh();
                Page page = view.Pages.Single();
                Assert.True(view.AllowEdit);
                // There is one image item per argument, three in all, in the Free part of the
                // remark.
                Assert.Equal(3, page.Remark.SoapParts.Free.Elements.OfType<MedicalRecordViewImageItem>().Count());
                Assert.Equal(MedicalRecordViewItemType.Rtf, page.Remark.SoapParts.Subject.Elements.Single().ItemType);
                Assert.Equal(5, page.Prescription.Dosages.Count);

                ImageViewer viewer = form.Controls.OfType<ImageViewer>().Single();
                Assert.Equal(args[0], viewer.FileName);
                Assert.Equal(40, viewer.Bitmap.Width);
                // The viewer sits just right of the record view, and the record view just below
                // the panel.
                Assert.Equal(view.Right, viewer.Left);
                Assert.Equal(panel.Bottom, view.Top);
            }
        }
    }
}
