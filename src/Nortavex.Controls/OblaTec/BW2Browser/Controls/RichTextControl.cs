using System;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraRichEdit;
using OblaTec.BW2Browser.Controls;


// used for Word like interface with RTF documents
namespace OblaTec.BW2Browser.Controls
{
	[System.ComponentModel.DesignerCategory("ObsoleteControls")]
	public class RichTextControl : Nortavex.Controls.RTFTextEditorControl
	{
        #region "Initialisation"
        /// <summary>
        /// create a RichTextBox control based on the definition in the Infod block
        /// </summary>
        /// 
        public RichTextControl(ControlContainer c)
            : base(c)
        {
        }

        #endregion


        #region "Design Time Methods"

        /// <summary>
        /// initialise the control properties from the Layout stream
        /// </summary>
        protected override void OnSetLayoutStream(ref System.IO.BinaryReader Reader)
        {
            // --- Read Layout Settings

            // 0 initial version
            // 1 added parent text reference, addresses support
            // 2 added border control items
            // 3 added tab order support
            // 4 added page break support
            // 5 added sharepoint data type support (set by new control menu)
            // 6 added more cachekey params
            // 7 added lock editing support
            // 8 uses help key to point to help docs
            // 9 ReadOnly replaced by a configurable property
            // 10 more hyperlink options
            // 11 added config property

            m_Version = Reader.ReadInt32();
            // The stored property name comes first, and it is checked against the business item
            // only after the rest of the layout has been read.
            string propName = Reader.ReadString();
            // This byte is read to keep the stream aligned, but its value is not used here.
            byte SuppressDataBind = Reader.ReadByte();

            TextFormat = (Nortavex.Controls.RTFTextEditorControl.FormatType)Reader.ReadByte();
            m_ReadOnly = (Reader.ReadByte() == 0 ? false : true);
			// Bytes are read as booleans where any non-zero value means true, while the writer
			// only ever emits 0 or 1.
			this.HyperlinksActive = (Reader.ReadByte() == 0 ? false : true);

			int iCount;

			// The count is a single byte, so at most 255 strings follow, and each one is read and
			// discarded.
			iCount = Reader.ReadByte();

			for (int i = 0; i < iCount; i++)
			{
				Reader.ReadString();
			}

			// version 2 supports border control stuff
			iCount = Reader.ReadByte();

			for (int i = 0; i < iCount; i++)
			{
				Reader.ReadString();
			}

			// version 4
			string TargetPanel = Reader.ReadString();
			// The target panel and security key are read only to advance the reader, and the
			// writer always stores empty strings for them.
			string SecurityKey = Reader.ReadString();


			CaptionKey = Reader.ReadString();
			CaptionWidth = Reader.ReadInt32();

            if (base.Container.BusinessItem.Properties.Exists(propName))
                PropertyName = propName;
            else
            {
                // the stored name is converted to a matching property
                String match = FindProperty(propName);
                // If no matching property is found, PropertyName is left unchanged.
                if (match != null)
                {
                    // The name as configured is kept so that the writer saves it back unchanged,
                    // rather than saving the matched name.
                    m_ConfiguredPropName = propName; // no change need to m_Version
                    PropertyName = match;
                }
            }

            // The spell checker flag is the last field, so it must stay last in the writer as
            // well.
            SpellCheckerActive = (Reader.ReadByte() == 0 ? false : true);

            // The caption and size depend on CaptionKey and CaptionWidth, so these calls must come
            // after every field has been read.
            SetCaption();

            ResizeControl();
        }


        /// <summary>
        /// write out the controls layout properies to the Layout stream
        /// </summary>
        protected override void OnGetLayoutStream(ref System.IO.BinaryWriter Writer)
        {
            // Version 10 is written even though the comments list 11; the reader does not branch
            // on m_Version, so the field order must match exactly.
            Writer.Write((int)10);

            if (!String.IsNullOrEmpty(m_ConfiguredPropName))
                Writer.Write(m_ConfiguredPropName);
            else if (PropertyName != null)
                Writer.Write(PropertyName);
            else
                Writer.Write("");

            // This is the placeholder for the SuppressDataBind byte, which the reader ignores.
            Writer.Write((byte)1);
            Writer.Write((byte)this.TextFormat);
            Writer.Write((byte)(m_ReadOnly == false ? 0 : 1));
			Writer.Write((byte)(this.HyperlinksActive == false ? 0 : 1));
			// These are two zero counts for the string lists the reader skips.
			Writer.Write((byte)0);
			Writer.Write((byte)0);

            Writer.Write("");
            Writer.Write("");

            if (m_CaptionKey != null)
                Writer.Write(m_CaptionKey);
            else
                Writer.Write("");

            Writer.Write(m_CaptionWidth);
            Writer.Write((byte)(this.m_SpellCheckerActive == false ? 0 : 1));
		}
		#endregion
	}
}
