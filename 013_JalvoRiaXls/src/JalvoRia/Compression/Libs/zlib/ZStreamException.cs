/*
 * Declares an IOException subtype, so handlers catching IOException also catch it.
 */
using System.IO;

namespace JalvoRia.Compression.Libs.zlib {
    public class ZStreamException : IOException {
        public ZStreamException() : base() { }
        public ZStreamException( string s ) : base( s ) { }
    }
}
