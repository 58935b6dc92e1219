// Stand-in for DevExpress (no registry serves it): the fields of a document in text order.
using System.Collections;
using System.Collections.Generic;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class FieldCollection : IEnumerable<Field>
	{
		private readonly List<Field> fields;

		internal FieldCollection(List<Field> fields)
		{
			this.fields = fields;
		}

		public IEnumerator<Field> GetEnumerator() => fields.GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => fields.GetEnumerator();
	}
}
