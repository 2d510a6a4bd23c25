namespace JalvoRia.VBReport8.Properties {
    /// <summary>
    ///   The library's strings (Resources.resx): ProgressTitle and MessageTitle, read by ProgressDialog.
    /// </summary>
    internal class Resources {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("JalvoRia.VBReport8.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }
    }
}
