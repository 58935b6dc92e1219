/*
 * Builds one portal shared by every test. On first use it starts the logged-in test portal and
 * gives each Constants.Info field a portal id. It then runs Init and Dispose on each concrete
 * IStartup type in a fixed list of assemblies. Join hands out that portal after clearing what an
 * earlier test queued or recorded. ObjectInfo and Opened fake what configuration loading would
 * give by writing private fields through reflection.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Tests
{
	/// <summary>
	/// The program as the client joins it: the IStartup parts of the assemblies the jobs use run
	/// once (as the client runs those of its folder), on the state a login leaves (LoggedInPortal).
	/// </summary>
	internal static class Program
	{
		/// <summary>
		/// Lazy's default mode is thread-safe, so test classes running in parallel share a single
		/// initialization. An exception in the factory is cached and rethrown on every later
		/// access.
		/// </summary>
		private static readonly Lazy<Portal> joined = new Lazy<Portal>(() =>
		{
			var portal = LoggedInPortal.Begin();
			// The ids the portal knows the product's objects, groups and dimensions by.
			var id = 1000L;
			foreach (var f in typeof(Constants).Assembly.GetTypes().Where(t => t.FullName.StartsWith("Nortavex.Business.Constants+"))
				.SelectMany(t => t.GetFields(BindingFlags.Public | BindingFlags.Static)).Where(f => typeof(Constants.Info).IsAssignableFrom(f.FieldType)))
				LoggedInPortal.Known(((Constants.Info)f.GetValue(null)).Guid, id++);
			foreach (var name in new[] { "OblaTec.BW2Browser", "Nortavex.BW2Client.Extensions", "Nortavex.Controls", "Nortavex.Business.Core", "OblaTec.BusinessSuite", "Nortavex.CPortalIntegration", "Nortavex.Business" })
				foreach (var t in Assembly.Load(name).GetTypes().Where(t => !t.IsAbstract && !t.IsInterface && typeof(IStartup).IsAssignableFrom(t)))
				{
					var s = (IStartup)Activator.CreateInstance(t);
					s.Init();
					// Each instance is disposed straight after Init, so only what Init stores
					// elsewhere outlives it.
					s.Dispose();
				}
			return portal;
		});

		public static Portal Join()
		{
			var portal = joined.Value;
			// Clearing here keeps one test's canned rows and recorded SQL out of the next test.
			LoggedInPortal.Answers.Clear();
			LoggedInPortal.Statements.Clear();
			return portal;
		}

		/// <summary>The business object a login's configuration holds under this GUID and id.</summary>
		public static OblaTec.BW2Browser.Infos.BusinessObjectInfo ObjectInfo(string guid)
		{
			var infos = joined.Value.ConfigurationInfo.BusinessObjectInfos;
			// An existing info is returned as it is, so repeated calls for one GUID register it
			// only once.
			if (infos.Exists(guid))
				return infos[guid];
			var id = joined.Value.GetItemIDbyGUID(guid);
			var boi = (OblaTec.BW2Browser.Infos.BusinessObjectInfo)typeof(OblaTec.BW2Browser.Infos.BusinessObjectInfo)
				.GetConstructors(BindingFlags.NonPublic | BindingFlags.Instance).Single(c => c.GetParameters().Length == 4).Invoke(new object[] { infos, id, guid, 1L });
			var items = (OblaTec.BW2Browser.Infos.StreamBasedInfo[])Field(infos, "m_Items");
			var count = (int)Field(infos, "m_Count");
			// Grows the private item array by one slot and stores the new count. It then maps the
			// id and the GUID to the new index, so a lookup by either one finds the info.
			Array.Resize(ref items, count + 1);
			items[count] = boi;
			LoggedInPortal.SetField(infos, "m_Items", items);
			LoggedInPortal.SetField(infos, "m_Count", count + 1);
			((System.Collections.Hashtable)Field(infos, "m_IDs"))[id] = count;
			((System.Collections.Hashtable)Field(infos, "m_GUIDs"))[guid] = count;
			return boi;
		}

		private static object Field(object target, string name)
		{
			// Walks up the base types, because with DeclaredOnly a field is found only on the type
			// that declares it. If no type has the name, it throws MissingFieldException.
			for (var t = target.GetType(); t != null; t = t.BaseType)
			{
				var f = t.GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly);
				if (f != null)
					return f.GetValue(target);
			}
			throw new MissingFieldException(name);
		}

		/// <summary>An item of type T as the portal opens it, with its property values.</summary>
		public static T Opened<T>(string boGuid, long id, params object[] values) where T : BusinessItem
		{
			// GetUninitializedObject runs no constructor, so every field the item relies on is set
			// by hand below.
			var bi = (T)FormatterServices.GetUninitializedObject(typeof(T));
			LoggedInPortal.SetField(bi, "_m_BusinessObjectInfo", ObjectInfo(boGuid));
			LoggedInPortal.SetField(bi, "_m_Portal", joined.Value);
			LoggedInPortal.SetField(bi, "m_ID", id);
			LoggedInPortal.SetField(bi, "m_GUID", Guid.NewGuid().ToString());
			LoggedInPortal.SetField(bi, "m_InvalidProperties", new System.Collections.Hashtable());
			LoggedInPortal.SetField(bi, "m_InvalidProperyList", new System.Collections.ArrayList());
			var props = (BusinessProperties)typeof(BusinessProperties).GetConstructors(BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance)
				.Single(c => c.GetParameters().Length == 2).Invoke(new object[] { joined.Value, bi });
			LoggedInPortal.SetField(bi, "_m_Properties", props);
			// values alternates property names and values; an odd length fails at values[i + 1].
			// Every property is added as tString, whatever its value holds.
			for (var i = 0; i < values.Length; i += 2)
				LoggedInPortal.SetField(props.Add((string)values[i], BusinessProperty.BusinessPropertyDataTypeEnum.tString), "m_Value", values[i + 1]);
			return bi;
		}
	}
}
