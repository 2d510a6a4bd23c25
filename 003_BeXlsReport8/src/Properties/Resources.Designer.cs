namespace BeXlsReport8.Properties {
    /// <summary>
    ///   The form's resources (Resources.resx): the save button and menu image sys256, kept as PNG bytes.
    /// </summary>
    internal class Resources {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("BeXlsReport8.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Drawing.Bitmap sys256 {
            get {
                byte[] bytes = (byte[])ResourceManager.GetObject("sys256");
                return new global::System.Drawing.Bitmap(new global::System.IO.MemoryStream(bytes));
            }
        }
    }
}
