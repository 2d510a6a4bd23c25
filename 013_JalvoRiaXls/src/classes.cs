/*
 * Declares plain holder types with only fields and no methods, so any parsing, checking or
 * computing happens in the code that fills them.
 */
namespace JalvoRia.Xls
{
    internal class HashInfo
    {
        /// <summary>
        /// len is a separate count, and nothing here keeps it equal to hash.Length.
        /// </summary>
        public uint len = 0;
        public byte [] hash = null;
    }

    internal class XorInfo
    {
        internal uint encryptKey = 0;
        internal uint hashKey = 0;
        internal byte [] hash = null;
        internal byte [] key_seq = null;
        internal char [] password = null;
    }

    internal class EncryptInfo
    {
        internal ushort stdtype = 0;
        internal ushort versionMajor = 0;
        internal ushort versionMinor = 0;
        internal uint flgs = 0;
        internal uint HdrSiz = 0;
        internal uint flgs2 = 0;
        internal uint SizeExtra = 0;
        internal uint AlgID = 0;
        internal uint AlgIDHash = 0;
        internal uint KeySize = 0;
        internal uint ProvType = 0;
        internal uint saltlen = 0;
        internal uint hashlen = 0;
        internal byte []  salt = null;
        internal byte []  EncryptedVerifier = null;
        internal byte []  EncryptedVerifierHash = null;
        /// <summary>
        /// Unlike XL002fREC, this holds the provider name as a char array rather than a string, so
        /// copying between the two needs a conversion.
        /// </summary>
        internal char []  szProviderName = null;
    }

    /// <summary>
    /// Has no field initializers, but C# still defaults its numbers to zero and szProviderName to
    /// null, matching the explicit defaults in the other classes.
    /// </summary>
    internal class XL002fREC
    {
        internal ushort versionMajor;
        internal ushort versionMinor;
        internal uint flgs;
        internal uint HdrSiz;
        internal uint flgs2;
        internal uint SizeExtra;
        internal uint AlgID;
        internal uint AlgIDHash;
        internal uint KeySize;
        internal uint ProvType;
        internal uint ignored1;
        internal uint ignored2;
        internal string szProviderName;
    }
}
