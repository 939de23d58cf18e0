namespace WpfInventory.Views {
    /// <summary>
    /// Strongly typed access to the button texts in Resource1.resx (the toolbar texts of the
    /// groups, packages, log book and print-list screens).
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class Resource1 {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resource1() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new global::System.Resources.ResourceManager("WpfInventory.Views.Resource1", typeof(Resource1).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static string Cancel {
            get { return ResourceManager.GetString("Cancel", resourceCulture); }
        }

        internal static string addLM {
            get { return ResourceManager.GetString("addLM", resourceCulture); }
        }

        internal static string addPerson {
            get { return ResourceManager.GetString("addPerson", resourceCulture); }
        }

        internal static string delGroup {
            get { return ResourceManager.GetString("delGroup", resourceCulture); }
        }

        internal static string delPaket {
            get { return ResourceManager.GetString("delPaket", resourceCulture); }
        }

        internal static string delPerson {
            get { return ResourceManager.GetString("delPerson", resourceCulture); }
        }

        internal static string modGroup {
            get { return ResourceManager.GetString("modGroup", resourceCulture); }
        }

        internal static string modPaket {
            get { return ResourceManager.GetString("modPaket", resourceCulture); }
        }

        internal static string newGroup {
            get { return ResourceManager.GetString("newGroup", resourceCulture); }
        }

        internal static string newPaket {
            get { return ResourceManager.GetString("newPaket", resourceCulture); }
        }

        internal static string printOpenPrintLists {
            get { return ResourceManager.GetString("printOpenPrintLists", resourceCulture); }
        }

        internal static string printProtAkt {
            get { return ResourceManager.GetString("printProtAkt", resourceCulture); }
        }

        internal static string printProtFull {
            get { return ResourceManager.GetString("printProtFull", resourceCulture); }
        }
    }
}
