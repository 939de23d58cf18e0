namespace EFDBConnection {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class Resource1 {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resource1() {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new global::System.Resources.ResourceManager("EFDBConnection.Resource1", typeof(Resource1).Assembly);
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static System.Drawing.Bitmap accept {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("accept", resourceCulture); }
        }

        internal static System.Drawing.Bitmap accept_small {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("accept_small", resourceCulture); }
        }

        internal static System.Drawing.Bitmap delete {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("delete", resourceCulture); }
        }

        internal static System.Drawing.Bitmap delete_small {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("delete_small", resourceCulture); }
        }

        internal static System.Drawing.Bitmap delete_small1 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("delete_small1", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl1 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl1", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl10 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl10", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl11 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl11", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl12 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl12", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl13 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl13", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl14 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl14", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl15 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl15", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl16 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl16", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl17 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl17", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl18 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl18", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl19 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl19", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl2 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl2", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl20 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl20", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl21 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl21", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl22 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl22", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl23 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl23", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl24 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl24", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl25 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl25", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl26 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl26", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl27 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl27", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl28 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl28", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl29 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl29", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl3 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl3", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl32 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl32", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl4 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl4", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl5 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl5", resourceCulture); }
        }

        internal static byte[] Dl50 {
            get { return (byte[])ResourceManager.GetObject("Dl50", resourceCulture); }
        }

        internal static byte[] dl51 {
            get { return (byte[])ResourceManager.GetObject("dl51", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl6 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl6", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl7 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl7", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl8 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl8", resourceCulture); }
        }

        internal static System.Drawing.Bitmap dl9 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("dl9", resourceCulture); }
        }

        internal static string Error {
            get { return ResourceManager.GetString("Error", resourceCulture); }
        }

        internal static System.Drawing.Bitmap Input {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Input", resourceCulture); }
        }

        internal static System.Drawing.Bitmap Lernm2 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Lernm2", resourceCulture); }
        }

        internal static System.Drawing.Bitmap Lernm3 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Lernm3", resourceCulture); }
        }

        internal static System.Drawing.Bitmap Lernm4 {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Lernm4", resourceCulture); }
        }

        internal static System.Drawing.Bitmap Lernmittel {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Lernmittel", resourceCulture); }
        }

        internal static System.Drawing.Bitmap Output {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("Output", resourceCulture); }
        }

        internal static System.Drawing.Bitmap @remove {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("remove", resourceCulture); }
        }

        internal static System.Drawing.Bitmap remove_small {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("remove_small", resourceCulture); }
        }
    }
}
