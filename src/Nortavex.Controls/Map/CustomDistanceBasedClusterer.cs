/*
 * Clusters map items for a DevExpress data adapter. At any zoom level other than the given maximum
 * it delegates to the built-in DistanceBasedClusterer; at the maximum it exposes every source item
 * unclustered. The clusteredLocally flag, set on each Clusterize call, decides whether IsBusy and
 * Items come from the wrapped clusterer or from this class. Local results are built on a new
 * thread that then calls the owner's OnClustered, so SetOwner must run before the first local
 * pass.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using DevExpress.XtraMap;
using DevExpress.Utils;

namespace Nortavex.Controls.Map
{
    public class CustomDistanceBasedClusterer : IClusterer
    {
        private readonly IClusterer distanceBasedClusterer;
        private readonly double maxZoomLevel;
        private bool clusteredLocally;
        private bool isBusy;
        private MapItemCollection currentItems;
        private IMapDataAdapter owner;


        public CustomDistanceBasedClusterer(double maxZoomLevel)
        {
            distanceBasedClusterer = new DevExpress.XtraMap.DistanceBasedClusterer();
            this.maxZoomLevel = maxZoomLevel;
            clusteredLocally = false;
            isBusy = false;
        }

        public bool IsBusy
        {
            get
            {
                if (!clusteredLocally)
                    return distanceBasedClusterer.IsBusy;
                else
                    return isBusy;
            }
        }

        public MapItemCollection Items
        {
            get
            {
                if (!clusteredLocally)
                    return distanceBasedClusterer.Items;
                else
                    return currentItems;
            }
        }

        public void Clusterize(IEnumerable<MapItem> sourceItems, MapViewport viewport, bool sourceChanged)
        {
            // Zoom counts as maximum within 0.01: with a maximum of 20, a level of 19.995 clusters
            // locally and 19.9 delegates.
            if (Math.Abs(viewport.ZoomLevel - maxZoomLevel) < 0.01)
            {
                clusteredLocally = true;
                ClusterizeLocally(sourceItems);
            }
            else
            {
                clusteredLocally = false;
                distanceBasedClusterer.Clusterize(sourceItems, viewport, sourceChanged);
            }
        }

        private void ClusterizeLocally(IEnumerable<MapItem> sourceItems)
        {
            Thread thread = new Thread(() =>
            {
                isBusy = true;

                // The new collection is tied to the owner set through SetOwner.
                currentItems = new MapItemCollection(owner);
                currentItems.AddRange(sourceItems.ToList());

                owner.OnClustered();
                isBusy = false;
            });
            thread.Start();
        }

        public void SetOwner(IMapDataAdapter owner)
        {
            this.owner = owner;
            distanceBasedClusterer.SetOwner(owner);
        }
    }
}
