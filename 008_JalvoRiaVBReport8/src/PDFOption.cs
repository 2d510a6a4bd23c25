using System;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Class  PDF file settings.
    /// </summary>
    public class PDFOption
    {
        /// <summary>
        /// All members of this class only store values on the parent report. Nothing here validates
        /// them or checks an error code.
        /// </summary>
        private CellReport parentComponent;

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="parent">container object(= CellReport class object)</param>
        public PDFOption(CellReport parent)
        {
            // The parent is stored without a null check, so a null parent only fails when a
            // property is set.
            parentComponent = parent;
        }

        /// <summary>
        /// Sets Metadata Title
        /// </summary>
        public string Title
        {
            set
            {
                // Write-only, like every option here. A value set earlier cannot be read back
                // through this class.
                parentComponent.PDFTitle = value;
            }
        }

        /// <summary>
        /// Sets Metadata Author
        /// </summary>
        public string Author
        {
            set
            {
                parentComponent.PDFAuthor = value;
            }
        }

        /// <summary>
        /// Sets Metadata Subject
        /// </summary>
        public string Subject
        {
            set
            {
                parentComponent.PDFSubject = value;
            }
        }

        /// <summary>
        /// Sets Metadata Application
        /// </summary>
        public string Application
        {
            set
            {
                parentComponent.PDFApplication = value;
            }
        }

        /// <summary>
        /// Sets Metadata Producer
        /// </summary>
        public string Producer
        {
            set
            {
                parentComponent.PDFProducer = value;
            }
        }

        /// <summary>
        /// Specifies images to insert. When ActiveReports for .NET image resources stored in XLS/XLSX can be extracted and directly placed in the PDF. If the definition, saving format, etc. are different from setting it becomes approximate image as a type of the setting etc. to have an influence in the PDF size. Jpeg file is stored as it is though it is PDF only in the case of JPG change but is changed in building image of the report, BMP format files.
        /// </summary>
        public ImageType ImageType
        {
            set
            {
                // The chosen image type is stored on the parent; no conversion happens here.
                parentComponent.PDFImageType = value;
            }
        }

        /// <summary>
        /// Specify the name of font to embed.
        /// The name of the font is set with the string array.
        /// </summary>
        /// <example>
        /// <code>
        /// Dim f(1) As String
        /// f(0) = "Times New Roman"
        /// f(1) = "Yu Mincho"
        /// PDFEmbedFonts = f
        /// </code>
        /// </example>
        public string[] EmbedFonts
        {
            set
            {
                // The array reference is stored as given. Setting it again replaces the earlier
                // list rather than adding to it.
                parentComponent.PDFEmbedFonts = value;
            }
        }

        /// <summary>
        /// It is an index of the visual quality of the symbol shape and the CMSYMBOLS font that becomes well (large is better such as very and fine best, better, and normal compression degree small) 0 - 100 or so (75) default.
        /// </summary>
        public int Quality
        {
            set
            {
                // Passed on unclamped, so range checking, if any, is left to whatever reads
                // PDFQuality.
                parentComponent.PDFQuality = value;
            }
        }

        /// <summary>
        /// Specify it to become easy to see when "fight" is seen in the thin line (line, border etc.).
        /// It is likely to take a lot of time to dramatically reduce the quality effect and the file size though this value is optimized by default (75) and is changed by the user.(close I do in 99,100 usually)
        /// </summary>
        public int PatternQuality
        {
            set
            {
                // Passed on unclamped like Quality.
                parentComponent.PDFPatternQuality = value;
            }
        }

        /// <summary>
        /// It furthermore considers it as a backslash to the Japan part by the arrangement of encoding as a character in all surroundings though \ and \ yen the ~ of ASCII is an arrangement in Euoropean part.
        /// (However, the font display may become yen by the font to use.)
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public bool IsReplaceYenSign
        {
            set
            {
                // Hidden from the designer property grid by Browsable(false), but still settable
                // from code.
                parentComponent.PDFIsReplaceYenSign = value;
            }
        }

        /// <summary>
        /// We set owner password
        /// </summary>
        public string OwnerPassword
        {
            set
            {
                // Stored as given. Whether a password is used depends on EncryptionType being set
                // as well.
                parentComponent.PDFOwnerPassword = value;
            }
        }

        /// <summary>
        /// We set user password
        /// </summary>
        public string UserPassword
        {
            set
            {
                // Stored as given, alongside the owner password.
                parentComponent.PDFUserPassword = value;
            }
        }

        /// <summary>
        /// Specifies the encryption in PDF to Encrypt LIFE.
        /// 
        /// PDFEncryptionType.None default.
        /// Not encrypted.
        /// PDFEncryptionType.RC4_40
        /// 40-bit RC4 encryption. 
        /// PDFEncryptionType.RC4_128
        /// 128-bit RC4 encryption. 
        /// PDFEncryptionType.AES
        /// 128-bit AES encryption
        /// </summary>
        public PDFEncryptionType EncryptionType
        {
            set
            {
                // The default per the summary is None, so the passwords and Permit stored here
                // only matter once this is set to something else.
                parentComponent.PDFEncryptionType = value;
            }
        }

        /// <summary>
        /// We set permission of encryption.
        /// </summary>
        public PDFPermit Permit
        {
            set
            {
                // Stored on the parent alongside the passwords and encryption type.
                parentComponent.PDFPermit = value;
            }
        }

        /// <summary>
        /// It is a charactor string array(in consisting of a half-width string array, 2 elements) EUDC 
        /// It is a real name of sheets containing arrwhen  it is Excel because ir arange this(as for the actual one , the file name of an individual EUDC file will have a lot of characters of 100 even if the absolute path is also shorted,   because there are the ones stored in the direcoties of some level or more of depths)
        /// Storing 256 of the file name to add the character with the registration by the ordinary user many numbers for the file name of the EUDC file when EUDC.TTF etc. which was a standard EUDC file of Microsoft Windows manages to 256 types managed are because a general registration user EUDC.TTF which is approximately 81KB increases up to a 5.7M disk capacity frequently in the case of absolute minimum specification.
        /// Specifying a column must be specified as follows in addition to type setting of the element.
        /// 
        /// Dim eufiles(1) As String
        /// Dim f() As String
        /// f = Split("ARIALUNI.TTF/LongFontName")
        /// eufiles(0) = f(0)
        /// eufiles(1) = f(1)
        /// 
        /// Usually, EUDC.TTF
        /// ARIALUNI.TTF
        /// setting.
        /// 
        /// PDFEUDCFiles = Array(Array("EUDC.TTF", "EUDC"),Array("ARIALUNI.TTF", "Arial Unicode MS"))
        /// 
        /// Although EUDC.TTF of MicrosoftWindows is usually used in Windows XP though it is not a normal EUDC file in ARIALNI.TTF.
        /// 
        /// However, "ARIALUNI.TTF" may not be actually attached to see the document standardly.(Not Designed) 
        /// </summary>
        public string[][] EUDCFiles
        {
            set
            {
                // Each inner array is expected to hold two strings: a font file name and a font
                // name, as in the example above.
                parentComponent.PDFEUDCFiles = value;
            }
        }
    }
}
