namespace JalvoRia.Xls
{
    /// <summary>
    /// BLIP の種類 ([MS-ODRAW] MSOBLIPTYPE)
    /// </summary>
    internal enum MSOBLIPTYPE : byte
    {
        msoblipEMF = 0x02,
        msoblipJPEG = 0x05,
        msoblipPNG = 0x06,
        msoblipDIB = 0x07,
    }

    /// <summary>
    /// BLIP レコードの inst (画像形式ごとの識別値、[MS-ODRAW] 2.2.23 以降)
    /// </summary>
    internal enum MSOBI : ushort
    {
        msobiEMF = 0x03D4,
        msobiJPEG = 0x046A,
        msobiPNG = 0x06E0,
        msobiDIB = 0x07A8,
    }

    /// <summary>
    /// FBSE.btWin32 の画像形式
    /// </summary>
    /// <remarks>
    /// PICT_WMF is the metafile blip as XlsListImageEx writes it for .wmf and .emf files alike
    /// (msoblipEMF, zlib data behind the OfficeArtMetafileHeader), which GetImageBinary unpacks.
    /// </remarks>
    internal enum ePICTUREFILETYPE : byte
    {
        PICT_WMF = MSOBLIPTYPE.msoblipEMF,
    }
}
