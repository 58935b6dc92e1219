/*
 * Reads one view item's import payload from a binary stream and holds it as read-only properties.
 * The constructor reads five strings, two tables and a string dictionary in a fixed order, and for
 * format versions above 2 it reads a second dictionary. That order must match the writer exactly,
 * because the stream has no markers between fields. It also fetches the view object's info and the
 * set of item guids that the portal's override cache reports as overridden.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions.ImportSolution;
using Nortavex.BW2Client.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Collections;

namespace Nortavex.Business.ImportSolution.View
{
	internal class ViewItemImportContext
	{
		public ViewItemImportContext(Portal portal, BinaryReader reader, int version, IReferenceResolver referenceResolver)
		{
			BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos[Constants.Common.Objects.View.Guid];
			ReferenceResolver = referenceResolver;
			OverriddenItemGuids = GetOverriddenItemGuids(portal, BusinessObjectInfo);

			TableNames = reader.ReadString();
			SelectSQL = reader.ReadString();
			IdFieldNames = reader.ReadString();
			BoidFieldNames = reader.ReadString();
			GuidToIdFieldNames = reader.ReadString();
			ItemsTable = GetTable(reader);
			GuidsTable = GetTable(reader);
			Fields = GetDictionary(reader);

			// For version 2 or lower there is no export section, and ExportData stays null.
			if (version > 2)
				ExportData = GetDictionary(reader);
		}

		public BusinessObjectInfo BusinessObjectInfo { get; }
		public IReferenceResolver ReferenceResolver { get; }
		public HashSet<String> OverriddenItemGuids { get; }
		public String TableNames { get; }
		public String SelectSQL { get; }
		public String IdFieldNames { get; }
		public String BoidFieldNames { get; }
		public String GuidToIdFieldNames { get; }
		public Table ItemsTable { get; }
		public Table GuidsTable { get; }
		public IDictionary<String, String> Fields { get; }
		public IDictionary ExportData { get; }

		private Table GetTable(BinaryReader reader)
		{
			var table = new Table();
			table.CreateFromBinaryReader(reader);
			return table;
		}

		private Dictionary<String, String> GetDictionary(BinaryReader reader)
		{
			var dict = new Dictionary<String, String>();
			// The dictionary is an Int32 count followed by that many key/value string pairs; a
			// repeated key makes Dictionary.Add throw.
			int propertyCount = reader.ReadInt32();

			for (var i = 0; i < propertyCount; i++)
				dict.Add(reader.ReadString(), reader.ReadString());

			return dict;
		}

		private HashSet<String> GetOverriddenItemGuids(Portal portal, BusinessObjectInfo info)
		{
			var table = portal.OverrideCache.GetOverriddenItemGuids(info);
			var set = new HashSet<String>();

			// Only the first column of each row is used, converted to a string.
			for (int i = 0; i < table.RowCount; i++)
				set.Add(table.GetValue(i, 0).ToString());

			return set;
		}
	}
}
