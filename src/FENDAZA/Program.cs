using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using FENDAZA.Controls.ExFlowLayoutPanel;
using FENDAZA.Controls.ImageViewer;
using FENDAZA.MedicalRecordControl;

namespace FENDAZA
{
    static class Program
    {
        /// <summary>
        /// アプリケーションのメイン エントリ ポイントです。
        /// </summary>
        /// <param name="args">画像ファイルのパス</param>
        [STAThread]
        static void Main(string[] args)
        {
            // Both calls must come before any window is created.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(CreateMainForm(args));
        }

        /// <summary>
        /// メイン画面: 画像ごとのチェックボックス、画像を貼ったカルテ、先頭の画像のビューアー
        /// </summary>
        internal static Form CreateMainForm(string[] args)
        {
            Form form = new Form();
            form.Text = "FENDAZA";
            form.Size = new Size(1000, 700);

            ExFlowLayoutPanel panel = new ExFlowLayoutPanel();
            panel.AllowDrop = true;
            panel.AutoScroll = true;
            panel.Dock = DockStyle.Top;
            // Drag scrolling acts within 60 px of either edge; 160 leaves a still band between.
            panel.Height = 160;
            foreach (string path in args)
            {
                DropSourceCheckBox checkBox = new DropSourceCheckBox();
                checkBox.Text = Path.GetFileName(path);
                checkBox.AutoSize = true;
                panel.Controls.Add(checkBox);
            }

            MedicalRecordView view = new MedicalRecordView();
            view.AllowEdit = true;
            view.Dock = DockStyle.Fill;
            Page page = new Page(view, DateTime.Now);
            view.Pages.Add(page);
            foreach (string path in args)
            {
                // An empty size takes the view's default display size.
                page.Remark.SoapParts.Free.AppendImage(Image.FromFile(path), 0, 0, Size.Empty, path);
            }

            ImageViewer viewer = new ImageViewer();
            viewer.Dock = DockStyle.Right;
            viewer.Width = 400;
            if (args.Length > 0)
            {
                viewer.SetPicture(args[0], null);
            }

            // Docking runs from the last control added, so the view fills what the others leave.
            form.Controls.Add(view);
            form.Controls.Add(viewer);
            form.Controls.Add(panel);
            return form;
        }
    }
}
