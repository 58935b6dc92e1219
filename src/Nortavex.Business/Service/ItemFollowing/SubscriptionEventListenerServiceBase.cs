/*
 * Shared base for the subscription listeners. It resolves the builder provider and loads the
 * derived class's subscriptions during construction. It then splits each event batch so that
 * subscription changes are handled before the item events they may affect.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using Application = OblaTec.BW2Browser.Application;

using Nortavex;
using Nortavex.Business.Common.ItemFollowing;

namespace Nortavex.Business.Service.ItemFollowing
{
	public abstract class SubscriptionEventListenerServiceBase : EventListenerServiceBase
	{
		protected static readonly TraceSource ts = new TraceSource("LegacyTraceSource");

		protected readonly IItemSubscriptionBuilderProvider provider;

		public SubscriptionEventListenerServiceBase(Application app)
			: base(app)
		{
			provider = ContainerFactory.GetItem<IItemSubscriptionBuilderProvider>();
			// This runs inside the base constructor, before any derived constructor body. Derived
			// InitSubscriptions must therefore create their own state, as both derived classes do.
			// provider is set just before, so it is already available.
			InitSubscriptions();
		}

        protected abstract void InitSubscriptions();
        protected abstract bool IsSubscriptionItemEvent(ItemEventArgs e);
        protected abstract void ProcessSubscriptionChangedEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events);
        protected abstract void ProcessItemEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events);

        protected override void ProcessEvents(IEnumerable<(ItemEventArgs e, ServerEventEnum type)> events)
        {
            // The batch is materialized once so it can be filtered twice. Subscription events go
            // first so the in-memory state is updated before item events are checked against it.
            var eventList = events.ToList();
            var subscriptionEvents = eventList.Where(x => IsSubscriptionItemEvent(x.e)).ToList();
            var itemEvents = eventList.Where(x => !IsSubscriptionItemEvent(x.e)).ToList();

            ProcessSubscriptionChangedEvents(subscriptionEvents);
            ProcessItemEvents(itemEvents);
        }

        protected virtual IItemSubscriptionBuilder GetNotificationBuilder(long boid)
		{
			return provider.GetItemSubscriptionBuilder(boid)
                ?? throw new ArgumentException("boid:" + app.Portal.Cache.GetItemTextMedium(boid));
		}
	}
}
