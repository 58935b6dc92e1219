/*
 * Base for services that react to item create, update and delete events raised by the application.
 * The constructor subscribes handlers that keep only the events the subclass's
 * IsItemEventApplicable accepts and queue each one with its event type. A background task runs
 * CheckEvents on a 5-second timer, which drains the queue into ProcessEvents, so handling happens
 * off the thread that raised the event. Dispose cancels the timer's token and unsubscribes the
 * handlers.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using Application = OblaTec.BW2Browser.Application;
using Nortavex.BW2Client.Extensions;
using Timer = System.Threading.Timer;
using System.Diagnostics;

namespace Nortavex.Business.Service
{
    public abstract class EventListenerServiceBase : IDisposable
    {
        private static readonly TraceSource eventListenerTrace = new TraceSource("LegacyTraceSource");
        private readonly TimeSpan waitDelaySeconds;
        protected readonly Application app;
        private readonly CancellationTokenSource refreshCancellationTokenSource;

        /// <summary>
        /// Thread-safe queue shared by the event handlers, which enqueue, and the timer callback,
        /// which dequeues.
        /// </summary>
        private readonly ConcurrentQueue<(OblaTec.BW2Browser.ItemEventArgs e, OblaTec.BW2Global.ServerEventEnum type)> collectedEvents;

        public EventListenerServiceBase(Application app)
        {
            this.app = app;
            this.collectedEvents = new ConcurrentQueue<(OblaTec.BW2Browser.ItemEventArgs e, OblaTec.BW2Global.ServerEventEnum type)>();
            this.waitDelaySeconds = TimeSpan.FromSeconds(5);

            this.app.ItemEventCreated += OnItemEventCreated;
            this.app.ItemEventDeleted += OnItemEventDeleted;
            this.app.ItemEventUpdated += OnItemEventUpdated;

            this.refreshCancellationTokenSource = new CancellationTokenSource();

            // The timer loop runs in its own task. Its token is the one Dispose cancels.
            Task.Factory.StartNew(() =>
            {
                Nortavex.BW2Client.Extensions.TaskExtensions.RunOnTimer(new Action(this.CheckEvents), waitDelaySeconds, refreshCancellationTokenSource.Token);
            });
        }

        private void CheckEvents()
        {
            eventListenerTrace.ExecuteWithTrace(() =>
            {
                this.ProcessEvents(this.DequeueAll());
            }, "CheckEvents");
        }

        /// <summary>
        /// Lazy: each item is dequeued only when ProcessEvents asks for the next one. Events
        /// enqueued while a batch is being processed can therefore join that batch, and items not
        /// yet enumerated stay in the queue.
        /// </summary>
        private IEnumerable<(OblaTec.BW2Browser.ItemEventArgs e, OblaTec.BW2Global.ServerEventEnum type)> DequeueAll()
        {
            while (this.collectedEvents.TryDequeue(out var eventArgs))
            {
                yield return (eventArgs.e, eventArgs.type);
            }
        }

        protected virtual void ProcessEvents(IEnumerable<(OblaTec.BW2Browser.ItemEventArgs e, OblaTec.BW2Global.ServerEventEnum type)> events)
        {
            foreach (var tuple in events)
            {
                this.ProcessEvent(tuple.e, tuple.type);
            }
        }

        /// <summary>
        /// By default the event is ignored; subclasses override this method or ProcessEvents.
        /// </summary>
        protected virtual void ProcessEvent(OblaTec.BW2Browser.ItemEventArgs e, OblaTec.BW2Global.ServerEventEnum type)
        { }

        protected abstract bool IsItemEventApplicable(OblaTec.BW2Browser.ItemEventArgs e,
            OblaTec.BW2Global.ServerEventEnum type);

        /// <summary>
        /// Same filter-then-enqueue pattern as the delete and update handlers; only the event type
        /// differs.
        /// </summary>
        protected virtual void OnItemEventCreated(OblaTec.BW2Browser.ItemEventArgs e)
        {
            var type = OblaTec.BW2Global.ServerEventEnum.CreateEvent;

            if (IsItemEventApplicable(e, type))
            {
                collectedEvents.Enqueue((e, type));
            }
        }

        protected virtual void OnItemEventDeleted(OblaTec.BW2Browser.ItemEventArgs e)
        {
            var type = OblaTec.BW2Global.ServerEventEnum.DeleteEvent;

            if (IsItemEventApplicable(e, type))
            {
                collectedEvents.Enqueue((e, type));
            }
        }

        protected virtual void OnItemEventUpdated(OblaTec.BW2Browser.ItemEventArgs e)
        {
            var type = OblaTec.BW2Global.ServerEventEnum.UpdateEvent;

            if (IsItemEventApplicable(e, type))
            {
                collectedEvents.Enqueue((e, type));
            }
        }

        public virtual void Dispose()
        {
            if (this.refreshCancellationTokenSource != null)
            {
                this.refreshCancellationTokenSource.Cancel();
            }

            if (this.app == null)
            {
                return;
            }

            this.app.ItemEventCreated -= OnItemEventCreated;
            this.app.ItemEventDeleted -= OnItemEventDeleted;
            this.app.ItemEventUpdated -= OnItemEventUpdated;
        }
    }
}
