namespace FENDAZA.Properties
{
    using System.Drawing;
    using System.Resources;

    /// <summary>
    /// Bitmaps of Resources.resx. Each read gives a new Bitmap, which the caller owns.
    /// </summary>
    internal static class Resources
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("FENDAZA.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        /// <summary>
        /// 停止バッジ (背景はマゼンタ)
        /// </summary>
        internal static Bitmap Stop
        {
            get { return (Bitmap)ResourceManager.GetObject("Stop"); }
        }

        /// <summary>
        /// プラスバッジ (背景はマゼンタ)
        /// </summary>
        internal static Bitmap Plus
        {
            get { return (Bitmap)ResourceManager.GetObject("Plus"); }
        }
    }
}
