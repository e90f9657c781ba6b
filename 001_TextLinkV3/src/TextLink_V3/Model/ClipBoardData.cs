/*
 * Holds the rich text and the variables of a copied selection, serializable so it can travel on
 * the clipboard under a format registered with the class's full name.
 */
using System;
using System.Windows.Forms;

namespace TextLink_V3.Model
{
    [Serializable()]
    public class ClipBoardData
    {
        public static DataFormats.Format Format = DataFormats.GetFormat(typeof(ClipBoardData).FullName);

        public string rtf;
        public MVariable[] var = new MVariable[8];
        
        public ClipBoardData(string newRtf, MVariable[] newVar)
        {
            rtf = newRtf;
            var = newVar;
        }
    }
}
