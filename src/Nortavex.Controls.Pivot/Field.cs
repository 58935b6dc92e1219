/*
 * Describes one pivot field: its caption, source field name, screen rectangle with a sort-order
 * glyph area, alignment, format and translation. It also carries a formula, a menu group, and
 * filter and measure flags. Almost every member is a plain accessor over a protected field.
 * TextRect and QueryName are the only values derived from others. TranslationFormat is a nested
 * holder for translated name, format and column name.
 */
using System.Drawing;
using System.Collections;
using OblaTec.BW2Browser.Controls;

namespace Nortavex.Controls.Pivot
{
	public class Field
	{
		protected string m_Text;
		protected string m_FieldName;
		protected FieldCollection m_Parent;
		protected Rectangle m_Rect;
		protected Order m_Order;
		protected Rectangle m_OrderRect;
		protected TextAlignment m_Align;
		protected string m_Format;
		protected TranslationFormat m_translation;

		protected bool m_isFilter;

		protected SortedList[] m_Values;

		public string Text {
			get {
				return m_Text;
			}
			set {
				m_Text = value;
			}
		}
		public string FieldName {
			get {
				return m_FieldName;
			}
			set {
				m_FieldName = value;
			}
		}
		public FieldCollection Parent {
			get {
				return m_Parent;
			}
			set {
				m_Parent = value;
			}
		}
		public Rectangle Rect {
			get {
				return m_Rect;
			}
			set {
				m_Rect = value;
			}
		}

		/// <summary>
		/// X, Y, Width and Height change m_Rect in place; this works because m_Rect is a field,
		/// whereas changing Rect.X through the property would alter only a copy of the struct.
		/// </summary>
		public int X {
			get {
				return m_Rect.X;
			}
			set {
				m_Rect.X = value;
			}
		}
		public int Y {
			get {
				return m_Rect.Y;
			}
			set {
				m_Rect.Y = value;
			}
		}
		public int Width {
			get {
				return m_Rect.Width;
			}
			set {
				m_Rect.Width = value;
			}
		}
		public int Height {
			get {
				return m_Rect.Height;
			}
			set {
				m_Rect.Height = value;
			}
		}
		public Order Order {
			get {
				return m_Order;
			}
			set {
				m_Order = value;
			}
		}
		public Rectangle OrderRect {
			get {
				return m_OrderRect;
			}
			set {
				m_OrderRect = value;
			}
		}
		public Rectangle TextRect {
			get {
				// The text area is the field rectangle minus the order glyph width, and minus it
				// once more for a filter field. For example, width 100 with an order width of 16
				// gives 84, or 68 for a filter.
				Rectangle r = new Rectangle(m_Rect.X, m_Rect.Y, m_Rect.Width - m_OrderRect.Width, m_Rect.Height);

				if (m_isFilter) {
					r.Width = r.Width - m_OrderRect.Width;
				}

				return r;
			}
		}
		public TextAlignment Alignment {
			get {
				return m_Align;
			}
			set {
				m_Align = value;
			}
		}
		public string Format {
			get {
				return m_Format;
			}
			set {
				m_Format = value;
			}
		}
		public TranslationFormat Translation {
			get {
				return m_translation;
			}
			set {
				m_translation = value;
			}
		}
		public SortedList[] Values {
			get {
				return null;
			}
		}
		public bool IsFilter {
			get {
				return m_isFilter;
			}
			set {
				m_isFilter = value;
			}
		}
		protected Formula m_Formula;
		public Formula Formula {
			get {
				return m_Formula;
			}
			set {
				m_Formula = value;
			}
		}
		/// <summary>
		/// Read-only from outside; only the protected field can change it.
		/// </summary>
		protected bool m_IsMeasureField;
		public bool IsMeasureField {
			get {
				return m_IsMeasureField;
			}
		}

		protected string m_MyKey;
		internal string MyKey {
			get {
				return m_MyKey;
			}
			set {
				m_MyKey = value;
			}
		}
		protected string m_MenuGroupName;
		public string MenuGroupName {
			get {
				return m_MenuGroupName;
			}
			set {
				m_MenuGroupName = value;
			}
		}
		/// <summary>
		/// Total labels are shown unless a caller turns them off.
		/// </summary>
		protected bool m_ShowTotalLabel = true;
		public bool ShowTotalLabel {
			get {
				return m_ShowTotalLabel;
			}
			set {
				m_ShowTotalLabel = value;
			}

		}

		/// <summary>
		/// Joins the field name and key with an underscore, so "Amount" with key "3" gives
		/// "Amount_3".
		/// </summary>
		public string QueryName {
			get {
				return FieldName + "_" + MyKey;
			}
		}

		protected bool m_isCuttedText;

		internal bool IsCuttedText {
			get {
				return m_isCuttedText;
			}
			set {
				m_isCuttedText = value;
			}
		}

		public Field(bool IsMeasure, string _text, string _fieldname, ref string menuGroupName, ref FieldCollection _Parent, TextAlignment align)
		{
		}

		public Field(bool IsMeasure, string _text, string _fieldname, ref string menuGroupName, TextAlignment align = TextAlignment.Left, string format = "", bool showTotalLabel = true)
		{
		}

		public Field Copy(FieldCollection parent)
		{
			return null;
		}

		public Field Move(FieldCollection parent, int index = -1)
		{
			return this;
		}

		public class TranslationFormat
		{
			private string m_TranslatedName;
			private string m_TranslatedFormat;
			private string m_translatedColumnName;

			public string TranslatedName {
				get {
					return m_TranslatedName;
				}
				set {
					m_TranslatedName = value;
				}
			}

			public string TranslatedFormat {
				get {
					return m_TranslatedFormat;
				}
				set {
					m_TranslatedFormat = value;
				}
			}

			internal string TranslatedColumnName {
				get {
					return m_translatedColumnName;
				}
				set {
					m_translatedColumnName = value;
				}
			}

			/// <summary>
			/// The format comes first and the translated name second, which is the reverse of the
			/// property order; the column name is not set here.
			/// </summary>
			public TranslationFormat(string tf, string tt)
			{
				m_TranslatedName = tt;
				m_TranslatedFormat = tf;
			}
		}
	}
}
