/*
 * Builds the status-bar entry that shows traffic totals and connection latency. It caches the
 * entry and rebuilds it only after the traffic updater raises its update event. The handler is
 * attached at the end of the first build and detached on Dispose.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Messages;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using System;
using System.Drawing;
using System.Text;
using System.Threading.Tasks;

namespace Nortavex.Business.Common.Explorer
{
    internal class LatencyController : IDisposable
    {
        private readonly Portal portal;
        /// <summary>
        /// Shared traffic source from the application; it supplies the byte counters, latency
        /// figures and update event.
        /// </summary>
        public readonly TrafficUpdater trafficUpdater;

        // status item info changes each update, so we will initialize new instance
        // volatile is added due to concurrency risk
        private volatile bool hasChanges = true;
        
        private StatusBarItemInfo info;

        public LatencyController(Portal portal)
        {
            this.portal = portal;
            trafficUpdater = portal.Application.TrafficUpdater;
        }

        public void Dispose()
        {
            trafficUpdater.UpdateTrafficEvent -= OnTrafficUpdaterUpdateTraffic;
        }

        /// <summary>
        /// Return status bar item info, newly created when traffic changed
        /// </summary>
        /// <param name="interactive">Interactive</param>
        /// <returns>status bar item info</returns>
        public async Task<StatusBarItemInfo> GetStatusItem(IInteractive interactive)
        {
            if (!hasChanges)
            {
                return info;
            }

            // Detaching first and reattaching in finally keeps exactly one subscription, however
            // many times this runs.
            trafficUpdater.UpdateTrafficEvent -= OnTrafficUpdaterUpdateTraffic;

            try
            {
                var builder = new StringBuilder();
                builder.Append(portal.Translation.GetTranslationText("Sent")).Append(": ").Append(GetBytesFormat(trafficUpdater.BytesSent));
                builder.Append(", ").Append(portal.Translation.GetTranslationText("Received")).Append(": ").Append(GetBytesFormat(trafficUpdater.BytesReceived));
                if (portal.User.IsSolutionDeveloper)
                {
                    builder.Append(", Cache: ").Append(portal.Cache.GetInMemoryCacheCount());
                }

                // Black is the image when the latency indicator is turned off in the registry.
                string buttonImage = "buttonblack";
                string tooltip = string.Empty;
                if (Business.Constants.Common.Registry.IsShowIndicateLatency.Value)
                {
                    if (trafficUpdater.HasEnoughSamples)
                    {
                        double averageLatency = trafficUpdater.AverageLatency;

                        buttonImage = "buttongreen";
                        // Average latency above 140 gives red, above 90 gives yellow, otherwise
                        // green; for example, 100 shows yellow.
                        if (averageLatency > 140f)
                        {
                            buttonImage = "buttonred";
                        }
                        else if (averageLatency > 90f)
                        {
                            buttonImage = "buttonyellow";
                        }

                        // The translated format string receives the last latency, the average, the
                        // deviation and the last measurement, in that order.
                        tooltip = string.Format(portal.Translation.GetTranslationText("ConnectionLatencyDetailsFormatString"),
                            trafficUpdater.LastLatency, averageLatency, trafficUpdater.LatencyDeviation, trafficUpdater.LastMeasurement);
                    }
                    else
                    {
                        tooltip = portal.Translation.GetTranslationText("ConnectionLatencyNoDataCollected");
                    }
                }

                info = new StatusBarItemInfo
                {
                    Text = builder.ToString(),
                    Image = portal.Images.GetImage(buttonImage, new Size(16, 16), ImageCache.MatchingRule.BestMatch),
                    Hint = tooltip
                };

                return await Task.FromResult(info);
            }
            finally
            {
                trafficUpdater.UpdateTrafficEvent += OnTrafficUpdaterUpdateTraffic;
                hasChanges = false;
            }
        }

        private void OnTrafficUpdaterUpdateTraffic(TrafficUpdater traffic)
        {
            hasChanges = true;
        }

        private string GetBytesFormat(long value)
        {
            // Integer division truncates to whole kilobytes, and "N" then formats with two
            // decimals. The Substring removes the separator and both decimals. For example,
            // 5,000,000 bytes gives 4882, then "4,882.00", then "4,882KB".
            string result = (value / 1024).ToString("N");
            result = result.Substring(0, Math.Max(0, result.Length - 3));
            return result + "KB";
        }
    }
}
