/*
 * Posts a server event for a context. The event can be queued as a delayed SQL insert into
 * tpelriVexEvents, added in memory to the context's ServerEvents, or both, depending on
 * context.Target. PostEvent first validates, returns early when events are suppressed, and
 * normalizes SourceId through CheckSource before dispatching. A non-zero ImpersonationUserID drops
 * the session id from the SQL row and prevents client posting. Client events whose item id cannot
 * be parsed have their new ids collected per item in ServerEventsIDsToResolve.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using Newtonsoft.Json;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.ServerEvents;

internal class ServerEventService : IServerEventService
{
	public void PostEvent(ServerEventContext context, ServerEventInfo info)
	{
		Validate(context, info);

		if (context.SuppressServerEvents)
		{
			return;
		}

		this.CheckSource(context, info);

		var clearSessionIdValue = context.ImpersonationUserID != 0;
		// Client posting happens only when the context does not execute on the server and no user
		// is impersonated.
		var onlyClientSubscribers = !context.ExecuteOnServer && !clearSessionIdValue;

		switch (context.Target)
		{
			case ServerEventContext.TargetType.OnlyServer:
				PostServerEvent(context, info, clearSessionIdValue);
				break;
			case ServerEventContext.TargetType.OnlyClient:
				if (onlyClientSubscribers)
				{
					PostClientEvent(context, info);
				}

				break;
			default:
				PostServerEvent(context, info, clearSessionIdValue);

				// In the default target, the row is always queued. A client copy is added only
				// when the real user is the source and the event type is in clientServerEvents.
				if (info.SourceId == context.RealUser.ID && onlyClientSubscribers && clientServerEvents.Contains(info.EventType))
				{
					PostClientEvent(context, info);
				}

				break;
		}
	}

	private static void Validate(ServerEventContext context, ServerEventInfo info)
	{
		if (context is null)
		{
			throw new ArgumentNullException(nameof(context));
		}

		if (info is null)
		{
			throw new ArgumentNullException(nameof(info));
		}
	}

	/// <summary>
	/// SourceId is cleared only when it equals the real user and the event names neither a long
	/// ItemId nor any ItemBoid.
	/// </summary>
	private void CheckSource(ServerEventContext context, ServerEventInfo info)
	{
		if (!info.SourceId.HasValue)
		{
			return;
		}

		if (info.SourceId.Value != context.RealUser.ID)
		{
			return;
		}

		if (info.ItemId is { } && info.ItemId is long)
		{
			return;
		}

		if (info.ItemBoid is not null)
		{
			return;
		}

		info.SourceId = null;
	}

	private void PostServerEvent(ServerEventContext context, ServerEventInfo info, bool clearSessionIdValue)
	{
		// Each placeholder is "@" plus the value's 1-based position in parameterValues. For
		// example, type, session and source give @1, @2 and @3.
		var parameterValues = new List<object>
		{
			(int)info.EventType,
		};

		var assigners = new Dictionary<string, string>
		{
			{ "ServerEvent_Type_ID", $"@{parameterValues.Count}" },
		};

		if (!clearSessionIdValue)
		{
			parameterValues.Add(context.SessionID);
			assigners.Add("ServerEvent_Session_ID", $"@{parameterValues.Count}");
		}

		if (info.SourceId.HasValue)
		{
			parameterValues.Add(info.SourceId.Value);
			assigners.Add("ServerEvent_Source_ID", $"@{parameterValues.Count}");
		}

		if (info.ItemId is { })
		{
			var itemId = info.ItemId.ToString();
			// ItemId is inlined as SQL text, not as a parameter.
			assigners.Add("ServerEvent_Item_ID", itemId);

			long itemBoid = 0;
			string itemBoidSql = null;
			// A long BOID, or a string that parses as a non-zero long, becomes a parameter. Other
			// non-empty strings are inlined as SQL. A null or zero BOID falls to the lookup
			// select, for example ItemBoid "0".
			if (info.ItemBoid is long lBoid)
			{
				itemBoid = lBoid;
			}
			else
			{
				itemBoidSql = info.ItemBoid?.ToString();
				if (!itemBoidSql.IsEmpty() && long.TryParse(itemBoidSql, out itemBoid))
				{
					itemBoidSql = null;
				}
			}

			if (itemBoid != 0)
			{
				parameterValues.Add(itemBoid);
				assigners.Add("ServerEvent_Item_BOID", $"@{parameterValues.Count}");
			}
			else if (!itemBoidSql.IsEmpty())
			{
				assigners.Add("ServerEvent_Item_BOID", itemBoidSql);
			}
			else
			{
				// Queues a select that fetches the BOID by item id, and refers to its result set
				// in the values list.
				context.AddSelect("__Item_BOID", "SELECT Item_BOID FROM tbw2Items WHERE Item_ID = " + itemId);
				assigners.Add("ServerEvent_Item_BOID", "[{ResultSet.__Item_BOID.Item_BOID}]");
			}
		}

		if (info.DestinationId.HasValue)
		{
			parameterValues.Add(info.DestinationId.Value);
			assigners.Add("ServerEvent_Destination_ID", $"@{parameterValues.Count}");
		}

		// Filter text longer than 32 characters is left out entirely, not truncated.
		if (!info.FilterValue.IsEmpty() && info.FilterValue.Length <= 32)
		{
			parameterValues.Add(info.FilterValue);
			assigners.Add("ServerEvent_Filter_Text", $"@{parameterValues.Count}");
		}

		if (info.DataDictionary.Any())
		{
			parameterValues.Add(JsonConvert.SerializeObject(info.DataDictionary));
			assigners.Add("ServerEvent_Data", $"@{parameterValues.Count}");
		}

		// Keys and Values enumerate in matching order, so each column lines up with its value.
		var columns = string.Join(", ", assigners.Keys);
		var sql = $"DELAYED INSERT INTO tpelriVexEvents ({columns}) VALUES ({string.Join(", ", assigners.Values)})";

		context.AddSQLIgnoreException(sql, parameterValues.ToArray());
	}

	private void PostClientEvent(ServerEventContext context, ServerEventInfo info)
	{
		// An event addressed to another user is not posted to this client.
		if (info.DestinationId.HasValue && info.DestinationId.Value != context.RealUser.ID)
		{
			return;
		}

		var newServerEvent = new ServerEvent
		{
			ServerEvent_Type_ID = (int)info.EventType,
			ServerEvent_Session_ID = context.SessionID,
			ServerEvent_Source_ID = info.SourceId.GetValueOrDefault(),
			ServerEvent_Destination_ID = info.DestinationId.GetValueOrDefault(),
			ServerEvent_Filter_Text = info.FilterValue,
			ServerEvent_Data = JsonConvert.SerializeObject(info.DataDictionary)
		};

		if (info.ItemId is { })
		{
			// Item id and BOID are set only when their text parses as a long; otherwise they stay
			// 0.
			if (long.TryParse(info.ItemId.ToString(), out var itemId))
			{
				newServerEvent.ServerEvent_Item_ID = itemId;
			}

			if (long.TryParse(info.ItemBoid?.ToString(), out var itemBoid))
			{
				newServerEvent.ServerEvent_Item_BOID = itemBoid;
			}
		}

		int newId = context.ServerEvents.Add(newServerEvent);

		// When the item id was not resolved, the new event id is added to an ArrayList kept under
		// info.ItemId, and the list is created on first use.
		if (newServerEvent.ServerEvent_Item_ID != 0)
		{
			return;
		}

		if (context.ServerEventsIDsToResolve[info.ItemId] is not ArrayList newItemServerEventsIDsToResolve)
		{
			newItemServerEventsIDsToResolve = new ArrayList();
			context.ServerEventsIDsToResolve[info.ItemId] = newItemServerEventsIDsToResolve;
		}

		newItemServerEventsIDsToResolve.Add(newId);
	}

	/// <summary>
	/// Event types with numeric values from 1024 to 8191 inclusive qualify for a client copy in the
	/// default target.
	/// </summary>
	private static readonly HashSet<ServerEventEnum> clientServerEvents = ((ServerEventEnum[])Enum.GetValues(typeof(ServerEventEnum))).Where(i => (int)i >= 1024 && (int)i <= 8191).ToHashSet();
}
