using Nortavex.Controls;
using OblaTec.BW2Browser.Forms;


namespace OblaTec.BW2Browser.Controls
{
    [System.ComponentModel.DesignerCategory("ObsoleteControls")]
    public class SyntaxEditorControl : SyntaxTextEditorControl
    {

        public SyntaxEditorControl(ControlContainer c)
            : base(c)
        {

        }


        /// <summary>
        /// read design time layout stream and set values
        /// </summary>
        /// <param name="Reader"></param>
        protected override void OnSetLayoutStream(ref System.IO.BinaryReader Reader)
        {
            // version1 - added number and default suppress it
            m_Version = Reader.ReadInt32();

            // The field order here must mirror OnGetLayoutStream: caption key, width, property
            // name, item count, then format.
            CaptionKey = Reader.ReadString();
            CaptionWidth = Reader.ReadInt32();
            PropertyName = Reader.ReadString();

            if (m_Version > 1)
            {
                // Each item is a string followed by a bool, and both are discarded; the writer
                // always saves a count of 0.
                int itemCount = Reader.ReadInt32();
                for (int i = 0; i < itemCount; i++)
                {
                    Reader.ReadString();
                    Reader.ReadBoolean();
                }
            }

            // Version 3 stored the format as a MIME-like string, compared case-insensitively, and
            // unknown values fall back to Text.
            if (m_Version == 3)
            {
                string textFormat = Reader.ReadString();
                if (string.Compare(textFormat, "text/xml", true) == 0)
                {
                    this.TextFormat = SyntaxTextEditorControl.FormatType.Xml;
                }
                else if (string.Compare(textFormat, "text/VB", true) == 0)
                {
                    this.TextFormat = SyntaxTextEditorControl.FormatType.Vb;
                }
                else
                    this.TextFormat = SyntaxTextEditorControl.FormatType.Text;
            }

            if (m_Version > 3)
            {
                // From version 4 onwards the format is stored as a single enum byte.
                TextFormat = (FormatType)Reader.ReadByte(); ;
            }
        }

        /// <summary>
        /// write out design time layout values to a stream
        /// </summary>
        /// <param name="Writer"></param>
        protected override void OnGetLayoutStream(ref System.IO.BinaryWriter Writer)
        {
            // write layout stream and set inforef values
            // version 1 includes a tabcollection count of zero
            Writer.Write((int)4);
            // BinaryWriter.Write(string) throws on null, so CaptionKey and PropertyName must be
            // set before saving.
            Writer.Write(this.CaptionKey);
            Writer.Write(this.CaptionWidth);
            Writer.Write(this.PropertyName);
            Writer.Write((int)0);
            Writer.Write((byte)TextFormat);
        }
    }
}
