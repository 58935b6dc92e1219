// Stand-in for DevExpress (no registry serves it): the named data sources of a Snap document.
using System;
using System.Collections.Generic;

namespace DevExpress.Snap.Core.API
{
	public class DataSourceInfoCollection
	{
		private readonly Dictionary<string, object> sources = new Dictionary<string, object>(StringComparer.Ordinal);

		public void Add(string name, object dataSource)
		{
			sources[name ?? string.Empty] = dataSource;
		}

		internal object Find(string name)
		{
			return sources.TryGetValue(name ?? string.Empty, out var source) ? source : null;
		}
	}
}
