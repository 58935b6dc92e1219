/*
 * Wraps a preview data provider for grid display by passing it to the base class, and returns null
 * for embedded images for every property.
 */
using Nortavex.Previews;
using System.Collections.Generic;

namespace Nortavex.Business.Preview
{
    internal class GridDataProvider : DataProviderBase
    {
        public GridDataProvider(IPreviewDataProvider dataProvider)
            : base(dataProvider)
        {
        }

        public override Dictionary<string, byte[]> GetEmbeddedImages(string propertyName)
        {
            return null;
        }
    }
}
