#pragma warning disable 1591

namespace JalvoRia.VBReport8 {
    
    
    /// <summary>
    ///   画像を格納するリソースクラス
    /// </summary>
    // このクラスは StronglyTypedResourceBuilder クラスが ResGen
    // または Visual Studio のようなツールを使用して自動生成されました。
    // メンバを追加または削除するには、.ResX ファイルを編集して、/str オプションと共に
    // ResGen を実行し直すか、または VS プロジェクトをビルドし直します。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class ImageResource {
        
        /// <summary>
        /// Cached manager shared by every property; it stays null until ResourceManager is first
        /// read and is never reset after that.
        /// </summary>
        private static global::System.Resources.ResourceManager resourceMan;
        
        /// <summary>
        /// Culture handed to every GetObject call; while it is null the lookup falls back to the
        /// calling thread's CurrentUICulture. It is only changed through Culture.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        /// <summary>
        /// The class is used only through its static members; the suppression keeps code analysis
        /// from reporting this empty constructor as uncalled.
        /// </summary>
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal ImageResource() {
        }
        
        /// <summary>
        ///   このクラスで使用されるキャッシュされた ResourceManager インスタンスを返します。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            // Creates the manager on the first read and returns the same cached instance on every
            // later read.
            get {
                // ReferenceEquals tests for null without going through any overloaded equality
                // operator.
                if (object.ReferenceEquals(resourceMan, null)) {
                    // The base name must equal the namespace-qualified name of the embedded
                    // .resources data in this assembly; a mismatch is not reported here but when a
                    // lookup runs, as a MissingManifestResourceException.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JalvoRia.VBReport8.ImageResource", typeof(ImageResource).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   強い型付けされたこのリソース クラスを使用して、すべての検索リソースに対し、
        ///   現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            // Returns whatever was last set, or null if nothing was set.
            get {
                return resourceCulture;
            }
            // A new value applies to every image property from its next read; setting null returns
            // lookups to the thread's CurrentUICulture.
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripAllButton_Image16 {
            // Each read performs a fresh lookup through ResourceManager; nothing is cached per
            // property in this class.
            get {
                // GetObject walks the culture fallback chain (specific culture, then neutral, then
                // invariant) and returns null when no level has an entry with this exact key; the
                // match is case-sensitive.
                object obj = ResourceManager.GetObject("toolStripAllButton_Image16", resourceCulture);
                // A null lookup result passes through the cast as null, so callers must handle a
                // missing image; an entry of another type throws InvalidCastException here.
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripAllButton_Image24 {
            // Same lookup as the _Image16 property above; only the key string differs.
            get {
                object obj = ResourceManager.GetObject("toolStripAllButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripAllButton_Image32 {
            // Same lookup again; the key must match the entry name in the .resx file character for
            // character.
            get {
                object obj = ResourceManager.GetObject("toolStripAllButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripAsideButton_Image16 {
            // The toolStripAsideButton group repeats the pattern of the group above: one getter
            // per suffix, each passing its own literal key and resourceCulture.
            get {
                object obj = ResourceManager.GetObject("toolStripAsideButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripAsideButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripAsideButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripAsideButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripAsideButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripFirstButton_Image16 {
            // Same pattern for the toolStripFirstButton keys; renaming an entry in the .resx file
            // without updating this key makes the getter return null.
            get {
                object obj = ResourceManager.GetObject("toolStripFirstButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripFirstButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripFirstButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripFirstButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripFirstButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripLastButton_Image16 {
            // Same pattern for the toolStripLastButton keys, each looked up with resourceCulture.
            get {
                object obj = ResourceManager.GetObject("toolStripLastButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripLastButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripLastButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripLastButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripLastButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripLengthButton_Image16 {
            // Same pattern for the toolStripLengthButton keys.
            get {
                object obj = ResourceManager.GetObject("toolStripLengthButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripLengthButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripLengthButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripLengthButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripLengthButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripNextButton_Image16 {
            // Same pattern for the toolStripNextButton keys; the result depends on Culture only if
            // culture-specific resource sets hold entries with these keys.
            get {
                object obj = ResourceManager.GetObject("toolStripNextButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripNextButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripNextButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripNextButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripNextButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripPrevButton_Image16 {
            // Same pattern for the toolStripPrevButton keys.
            get {
                object obj = ResourceManager.GetObject("toolStripPrevButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripPrevButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripPrevButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripPrevButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripPrevButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripSaveButton_Image16 {
            // Same pattern for the toolStripSaveButton keys.
            get {
                object obj = ResourceManager.GetObject("toolStripSaveButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripSaveButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripSaveButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripSaveButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripSaveButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripSplitPrintButton_Image16 {
            // Same pattern for the toolStripSplitPrintButton keys; note the key contains
            // SplitPrint, not Print alone.
            get {
                object obj = ResourceManager.GetObject("toolStripSplitPrintButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripSplitPrintButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripSplitPrintButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripSplitPrintButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripSplitPrintButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripZoomInButton_Image16 {
            // Same pattern for the toolStripZoomInButton keys.
            get {
                object obj = ResourceManager.GetObject("toolStripZoomInButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripZoomInButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripZoomInButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripZoomInButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripZoomInButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripZoomOutButton_Image16 {
            // Same pattern for the toolStripZoomOutButton keys, the last group in the class.
            get {
                object obj = ResourceManager.GetObject("toolStripZoomOutButton_Image16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripZoomOutButton_Image24 {
            get {
                object obj = ResourceManager.GetObject("toolStripZoomOutButton_Image24", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   (Bitmap) 型の ?? のようにローカライズされたリソースを検索します。
        /// </summary>
        internal static System.Drawing.Bitmap toolStripZoomOutButton_Image32 {
            get {
                object obj = ResourceManager.GetObject("toolStripZoomOutButton_Image32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
#pragma warning restore 1591
