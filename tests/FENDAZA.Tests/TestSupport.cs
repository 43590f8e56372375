using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using FENDAZA.Controls.ExFlowLayoutPanel;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace FENDAZA.Tests
{
    /// <summary>
    /// Writes picture files for the program's arguments and raises protected event methods as
    /// Windows Forms does.
    /// </summary>
    static class TestSupport
    {
        public static string Picture(string name, int width, int height)
        {
            string path = Path.Combine(Path.GetTempPath(), name);
            using (Bitmap bmp = new Bitmap(width, height))
            {
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    g.Clear(Color.SteelBlue);
                }
                bmp.Save(path, ImageFormat.Png);
            }
            return path;
        }

        public static string[] Pictures(int count)
        {
            string[] paths = new string[count];
            for (int i = 0; i < count; i++)
            {
                paths[i] = Picture("fendaza-" + (char)('a' + i) + ".png", 40 + i, 30);
            }
            return paths;
        }

        /// <summary>
        /// Shows the main window, narrowed to the width given unless it is 0, and returns its panel.
        /// </summary>
        public static ExFlowLayoutPanel ShowPanel(Form form, int width)
        {
            if (width > 0)
            {
                form.ClientSize = new Size(width, 400);
            }
            form.Show();
            ExFlowLayoutPanel panel = form.Controls.OfType<ExFlowLayoutPanel>().Single();
            // Mono keeps the wide layout after the window narrows; turning AutoScroll off and on
            // lays the panel out again.
            panel.AutoScroll = false;
            panel.AutoScroll = true;
            Application.DoEvents();
            return panel;
        }

        public static void Raise(object target, string method, EventArgs args)
        {
            target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public, null, new[] { args.GetType() }, null).Invoke(target, new object[] { args });
        }
    }
}
