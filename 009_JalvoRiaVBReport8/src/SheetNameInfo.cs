/*
 * Holds a sheet name paired with an integer count as a plain value type.
 */
using System.Windows.Forms;
using JalvoRia.VBReport8;

namespace JalvoRia.VBReport8
{
    internal struct SheetNameInfo
    {
        public string sheetName;
        public int count;
    }
}
