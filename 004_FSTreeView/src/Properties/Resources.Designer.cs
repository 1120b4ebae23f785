namespace FSTreeView.Properties
{
    using System.Drawing;
    using System.Globalization;
    using System.Resources;

    // The tree's check box state images (index 0 unused, 1 unchecked, 2 checked, 3 indeterminate).
    internal static class Resources
    {
        private static ResourceManager resourceManager;

        internal static ResourceManager ResourceManager
        {
            get
            {
                return resourceManager ?? (resourceManager =
                    new ResourceManager("FSTreeView.Properties.Resources", typeof(Resources).Assembly));
            }
        }

        internal static CultureInfo Culture { get; set; }

        internal static Bitmap Checked0 { get { return (Bitmap)ResourceManager.GetObject("Checked0", Culture); } }
        internal static Bitmap Checked1 { get { return (Bitmap)ResourceManager.GetObject("Checked1", Culture); } }
        internal static Bitmap Checked2 { get { return (Bitmap)ResourceManager.GetObject("Checked2", Culture); } }
        internal static Bitmap Checked3 { get { return (Bitmap)ResourceManager.GetObject("Checked3", Culture); } }
    }
}
