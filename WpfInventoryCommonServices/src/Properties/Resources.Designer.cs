namespace WpfInventory.Common.Properties {
    /// <summary>
    /// Strongly typed access to the pictures and texts of the common services; the same names and
    /// types as EFDBConnection.Resource1 (print-list icons, small action icons, the error caption),
    /// so the EF layer can use this one class.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class Resources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources() {
        }

        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new global::System.Resources.ResourceManager("WpfInventory.Common.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        public static System.Drawing.Bitmap accept_small {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("accept_small", resourceCulture); }
        }

        public static System.Drawing.Bitmap delete_small {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("delete_small", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl1 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl1", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl10 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl10", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl11 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl11", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl12 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl12", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl14 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl14", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl15 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl15", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl16 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl16", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl17 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl17", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl18 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl18", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl19 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl19", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl2 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl2", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl20 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl20", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl21 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl21", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl22 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl22", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl23 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl23", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl24 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl24", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl25 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl25", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl26 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl26", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl27 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl27", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl28 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl28", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl3 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl3", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl4 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl4", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl5 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl5", resourceCulture); }
        }

        public static byte[] Dl50 {
            get { return (byte[])ResourceManager.GetObject("Dl50", resourceCulture); }
        }

        public static byte[] dl51 {
            get { return (byte[])ResourceManager.GetObject("dl51", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl6 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl6", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl7 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl7", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl8 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl8", resourceCulture); }
        }

        public static System.Drawing.Bitmap dl9 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl9", resourceCulture); }
        }

        public static System.Drawing.Bitmap Input {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Input", resourceCulture); }
        }

        public static System.Drawing.Bitmap Output {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Output", resourceCulture); }
        }

        public static System.Drawing.Bitmap remove_small {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("remove_small", resourceCulture); }
        }
    }
}
