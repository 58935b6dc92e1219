/*
 * Holds a pivot layout as three field groups for rows, columns and data, each starting as an empty
 * FieldCollection, plus the keyed dictionary of fields passed to the constructor.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.Pivot
{
	public class PivotView
	{
		private FieldCollection m_RowFields;
		private FieldCollection m_ColFields;
		private FieldCollection m_DataFields;

		private Dictionary<string, Field> m_fields;

		internal FieldCollection RowFields {
			get {
				return m_RowFields;
			}
			set {
				m_RowFields = value;
			}
		}

		internal FieldCollection ColumnFields {
			get {
				return m_ColFields;
			}
			set {
				m_ColFields = value;
			}
		}

		internal FieldCollection DataFields {
			get {
				return m_DataFields;
			}
			set {
				m_DataFields = value;
			} 
		}
		public PivotView(Dictionary<string, Field> fields)
		{
			// The dictionary is kept by reference, so entries the caller adds or removes later are
			// visible here.
			m_fields = fields;
			m_RowFields = new FieldCollection();
			m_ColFields = new FieldCollection();
			m_DataFields = new FieldCollection();
		}

		public Field AddColumnFields(string key)
		{
			return null;
		}

		public Field AddRowFields(string key)
		{
			return null;
		}

		public Field AddMeasureField(string key)
		{
			return null;
		}
	}

}
