/*
 * Holds one area's coordinates, sheet number and name type; every field starts at -1 or 65535, all
 * bits set for its type.
 */
namespace JalvoRia.Xls
{
    internal class OneArea
    {
        internal short sx = ((short)(-1));
        internal ushort sy = ((ushort)65535);
        internal short ex = ((short)(-1));
        internal ushort ey = ((ushort)65535);
        internal short sheetNo = ((short)(-1));
        internal short nameType = ((short)(-1));

        public OneArea()
        {
        }

    }

}
