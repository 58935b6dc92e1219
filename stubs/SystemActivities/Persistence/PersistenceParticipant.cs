// Stand-in for System.Activities.Persistence (not in Mono): an extension that saves values of its
// own with the workflow instance and gets them back when the instance is loaded.
using System.Collections.Generic;
using System.Xml.Linq;

namespace System.Activities.Persistence
{
	public abstract class PersistenceParticipant
	{
		protected virtual void CollectValues(out IDictionary<XName, object> readWriteValues, out IDictionary<XName, object> writeOnlyValues)
		{
			readWriteValues = null;
			writeOnlyValues = null;
		}

		protected virtual void PublishValues(IDictionary<XName, object> readWriteValues)
		{
		}

		internal void Collect(out IDictionary<XName, object> readWriteValues, out IDictionary<XName, object> writeOnlyValues)
		{
			CollectValues(out readWriteValues, out writeOnlyValues);
		}

		internal void Publish(IDictionary<XName, object> readWriteValues)
		{
			PublishValues(readWriteValues);
		}
	}
}
