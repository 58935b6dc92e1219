/*
 * Builds the state a login leaves without running the login. Reflection creates the application,
 * portal, user and session, and sets Database as the portal's connection type. Tests script
 * database answers with Rows and GUID ids with Known. Database decodes each script request,
 * records every statement in Statements, and answers each select with the Table whose key is the
 * longest text found in the select. Begin must run first in every test because it clears answers
 * and statements. The portal itself is built once and shared, which is why the assembly runs its
 * tests one at a time.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>
	/// The state a successful login leaves, made by the test: the client's application and portal with a
	/// user and a session, the table columns the mappings name, and a database that answers the portal's
	/// scripts with the rows a test gives. The login and its licence check are not run.
	/// </summary>
	internal static class LoggedInPortal
	{
		private const BindingFlags Flags = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static;
		/// <summary>
		/// Built by the first Begin call and reused by every later one.
		/// </summary>
		private static Portal portal;

		/// <summary>Rows by statement: the longest text the statement contains picks its rows.</summary>
		public static readonly List<KeyValuePair<string, Table>> Answers = new List<KeyValuePair<string, Table>>();
		/// <summary>Every statement the client sent, in order.</summary>
		public static readonly List<string> Statements = new List<string>();

		public static Portal Begin(params string[] columns)
		{
			Answers.Clear();
			Statements.Clear();
			if (portal == null)
			{
				// A fresh temporary folder holds the configuration the application reads.
				var root = Path.Combine(Path.GetTempPath(), "eshop031-" + Guid.NewGuid().ToString("N"));
				Directory.CreateDirectory(root);
				// One portal whose GUID is the key looked up below in the application's portal
				// list.
				var xml = "<Configuration><Portals><Portal><Guid>{00000000-0000-0000-0000-000000000031}</Guid>" +
					"<DisplayName>Test</DisplayName><ConnectionURL>http://127.0.0.1/</ConnectionURL></Portal></Portals></Configuration>";
				File.WriteAllText(Path.Combine(root, "portals.xml"), xml);
				File.WriteAllText(root + "\\portals.xml", xml);
				var app = new OblaTec.BW2Browser.Application(root, root);
				var portals = Field(app, "m_Portals");
				// Finds the string-keyed indexer of m_Portals and fetches the portal info stored
				// under that GUID.
				var info = portals.GetType().GetProperties(Flags).First(x => x.Name == "Item" && x.GetIndexParameters()[0].ParameterType == typeof(string))
					.GetValue(portals, new object[] { "{00000000-0000-0000-0000-000000000031}" });
				// Creates the portal through its non-public three-argument constructor, with the
				// application, the info and an empty string.
				var p = (Portal)typeof(Portal).GetConstructors(Flags).Single(c => c.GetParameters().Length == 3).Invoke(new[] { app, info, "" });
				SetField(p.User, "m_Name", "test");
				SetField(p.User, "m_ID", 1L);
				SetField(p, "m_SessionGuid", Guid.NewGuid().ToString());
				// The portal creates its connection from this type, so every script goes to
				// Database.
				SetField(p, "m_ConnectionType", typeof(Database));
				SetField(app, "m_portal", p);
				ContainerFactory.RegisterInstance<Portal>(x => p);
				portal = p;
			}
			// Columns are registered under their lower-case name. They are never removed, so
			// columns from earlier tests stay known.
			var known = (Hashtable)Field(portal.ConfigurationInfo, "m_Columns");
			foreach (var column in columns)
				known[column.ToLowerInvariant()] = column;
			return portal;
		}

		/// <summary>The id the portal knows an item GUID by.</summary>
		public static void Known(string guid, long id)
		{
			((Hashtable)Field(portal, "m_GUID2IDCache"))[guid] = id;
		}

		/// <summary>Rows the database gives to a statement holding the text.</summary>
		public static void Rows(string statementPart, string columns, params object[] values)
		{
			// For example, Rows("X", "A, B", 1L, "a", 2L, "b") gives column A as tLong and B as
			// tString, with two rows. Types come from the first row's values, and a missing value
			// gives tString.
			var names = columns.Split(',').Select(c => c.Trim()).ToArray();
			var t = new Table();
			for (var i = 0; i < names.Length; i++)
			{
				var v = values.Length > i ? values[i] : null;
				t.Columns.Add(names[i], v is long || v is int ? DataTypeEnum.tLong : v is decimal ? DataTypeEnum.tDecimal : v is byte[] ? DataTypeEnum.tByteArray : v is DateTime ? DataTypeEnum.tDate : v is bool ? DataTypeEnum.tBoolean : v is short ? DataTypeEnum.tShort : DataTypeEnum.tString);
			}
			// The integer division drops trailing values that do not fill a whole row.
			for (var r = 0; r < values.Length / names.Length; r++)
			{
				t.Rows.Add(1);
				for (var i = 0; i < names.Length; i++)
					t.SetValue(r, i, values[r * names.Length + i]);
			}
			Answers.Add(new KeyValuePair<string, Table>(statementPart, t));
		}

		/// <summary>An item as the portal opens it: its business object, id and property values.</summary>
		public static BusinessItem OpenedItem(long boid, long id, params object[] values)
		{
			// The item is made without running a constructor, so only the fields set here are
			// filled.
			var bi = (BusinessItem)FormatterServices.GetUninitializedObject(typeof(OpenedDocument));
			var boi = FormatterServices.GetUninitializedObject(typeof(OblaTec.BW2Browser.Infos.BusinessObjectInfo));
			// The business object id is stored in m_ID, which is declared on the StreamBasedInfo
			// base.
			typeof(OblaTec.BW2Browser.Infos.StreamBasedInfo).GetField("m_ID", Flags).SetValue(boi, boid);
			SetField(bi, "_m_BusinessObjectInfo", boi);
			SetField(bi, "_m_Portal", portal);
			SetField(bi, "m_ID", id);
			SetField(bi, "m_GUID", Guid.NewGuid().ToString());
			var props = (BusinessProperties)typeof(BusinessProperties).GetConstructors(Flags).Single(c => c.GetParameters().Length == 2).Invoke(new object[] { portal, bi });
			SetField(bi, "_m_Properties", props);
			// Values come in name/value pairs, and every property is typed as a string.
			for (var i = 0; i < values.Length; i += 2)
				SetField(props.Add((string)values[i], BusinessProperty.BusinessPropertyDataTypeEnum.tString), "m_Value", values[i + 1]);
			return bi;
		}

		private class OpenedDocument : BusinessItem
		{
		}

		/// <summary>
		/// Walks up the base types, because a private field is only found through the type that
		/// declares it.
		/// </summary>
		public static void SetField(object target, string name, object value)
		{
			var t = target.GetType();
			while (t != null && t.GetField(name, Flags | BindingFlags.DeclaredOnly) == null)
				t = t.BaseType;
			t.GetField(name, Flags | BindingFlags.DeclaredOnly).SetValue(target, value);
		}

		public static object Field(object target, string name)
		{
			var t = target.GetType();
			while (t.GetField(name, Flags | BindingFlags.DeclaredOnly) == null)
				t = t.BaseType;
			return t.GetField(name, Flags | BindingFlags.DeclaredOnly).GetValue(target);
		}

		/// <summary>
		/// The portal's database as the client reaches it: each script's selects are answered with the
		/// rows given for them (none when no answer matches); every statement is recorded.
		/// </summary>
		public class Database : OblaTec.BW2Browser.Transport.Connection
		{
			public event OblaTec.BW2Browser.Transport.Connection.SendProgressEventHandler SendProgress;
			public event OblaTec.BW2Browser.Transport.Connection.ReceiveProgressEventHandler ReceiveProgress;
			public event OblaTec.BW2Browser.Transport.Connection.ClosedEventHandler Closed;
			public int Timeout { get; set; }
			public bool MustEncrypt => false;

			public void Init(Portal p)
			{
			}

			public byte[] SendRequest(byte[] b)
			{
				// Frame: flags, session GUID, body length, body (message id, script).
				var br = new BinaryReader(new MemoryStream(b, 21, b.Length - 21));
				var messageId = br.ReadByte();
				// The string after the message id is read and ignored.
				br.ReadString();
				var count = br.ReadInt32();
				var selects = new List<KeyValuePair<string, string>>();
				// Each command is read as its kind, its command word and two argument strings.
				for (var i = 1; i <= count; i++)
				{
					var kind = br.ReadString();
					var command = br.ReadString();
					var arg1 = br.ReadString();
					var arg2 = br.ReadString();
					// A statement with arguments is recorded with their values after it (@1, @2...).
					Statements.Add(command + " " + arg1 + " " + arg2 + (kind == "XSTR" ? ReadArgs(br) : ""));
					// Only selects receive result tables. arg1 names the result and arg2 is the
					// text matched against Answers.
					if (command == "SELECT" || command == "FIRSTOF" || command == "SELECTIGN")
						selects.Add(new KeyValuePair<string, string>(arg1, arg2));
				}
				var body = new MemoryStream();
				var bw = new BinaryWriter(body);
				foreach (var s in selects)
				{
					// When several keys match, the longest one wins, so a specific key such as a
					// WHERE clause beats a shared FROM key. When nothing matches, an empty Table
					// is returned.
					var answer = Answers.Where(a => s.Value.Contains(a.Key)).OrderByDescending(a => a.Key.Length).FirstOrDefault();
					// Each result is marked with a 1 byte, written as a table, then followed by
					// its name. A final 0 byte ends the list.
					bw.Write((byte)1);
					(answer.Value ?? new Table()).WriteToBinaryWriter(bw);
					bw.Write(s.Key);
				}
				bw.Write((byte)0);
				bw.Flush();
				var payload = body.ToArray();
				// The payload is gzipped only when the request's message id asks for a compressed
				// response.
				if (messageId == (byte)OblaTec.BW2Global.Transport.MessageID.DBScriptMessageCompressResponseID)
				{
					var gz = new MemoryStream();
					using (var z = new GZipStream(gz, CompressionMode.Compress, true))
						z.Write(payload, 0, payload.Length);
					payload = gz.ToArray();
				}
				// The payload follows five leading bytes that stay zero.
				var reply = new byte[payload.Length + 5];
				Array.Copy(payload, 0, reply, 5, payload.Length);
				return reply;
			}

			/// <summary>
			/// Reads an Int16 count, then one tag byte per value. Tag 1 is a quoted string, 2 a
			/// length-prefixed byte block as Base64, 3 ticks as a sortable date, 5 a double, 6 a
			/// decimal and 7 a single. Tag 4 skips 16 bytes unrecorded, but still uses up its @
			/// number.
			/// </summary>
			private static string ReadArgs(BinaryReader br)
			{
				var values = "";
				for (int i = 1, n = br.ReadInt16(); i <= n; i++)
				{
					switch (br.ReadByte())
					{
						case 1: values += " @" + i + "='" + br.ReadString() + "'"; break;
						case 2: values += " @" + i + "=" + Convert.ToBase64String(br.ReadBytes(br.ReadInt32())); break;
						case 3: values += " @" + i + "=" + new DateTime(br.ReadInt64()).ToString("s"); break;
						case 4: br.ReadBytes(16); break;
						case 5: values += " @" + i + "=" + br.ReadDouble(); break;
						case 6: values += " @" + i + "=" + br.ReadDecimal(); break;
						case 7: values += " @" + i + "=" + br.ReadSingle(); break;
					}
				}
				return values;
			}

			/// <summary>
			/// Runs the synchronous path and wraps the result in a completed task.
			/// </summary>
			public Task<byte[]> SendRequestAsync(byte[] b, CancellationToken cancelToken) => Task.FromResult(SendRequest(b));

			public void Close()
			{
			}

			public void Dispose()
			{
			}
		}
	}
}
