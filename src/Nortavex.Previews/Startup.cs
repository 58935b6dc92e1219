/*
 * Registers the preview manager and the previewer implementations with the container. Each
 * view-type previewer is registered under a view-type class name, and a factory delegate resolves
 * a previewer by that name; PreviewManager builds the same names from preview configs.
 */
using System;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.Chart;
using Nortavex.Previews.Previewer.Gauge;
using Nortavex.Previews.Previewer.Html.Custom;
using Nortavex.Previews.Previewer.Html.Razor;
using Nortavex.Previews.Previewer.ListOfItems.Card;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using Nortavex.Previews.Previewer.ListOfItems.Tree;

namespace Nortavex.Previews
{
    /// <summary>
    /// <see cref="IStartup"/> impl.
    /// </summary>
    public class Startup : IStartup
    {
        #region IStartup

        public void Init()
        {
            ContainerFactory.Register<PreviewManager, IPreviewManager>();

            // The registered instance takes a container context and returns a name-to-previewer
            // lookup, which becomes PreviewManager's constructor argument.
            ContainerFactory.RegisterInstance((Func<IContainerContext, Func<string, IPreviewer>>)
                                              (context => (name => context.GetItem<IPreviewer>(name))));

            #region Grid-, Cards, Tree, Custom JS/RazorEngine

            // Each name matches the view-type class name that PreviewManager passes to the
            // factory.
            ContainerFactory.Register<GridPreviewer, IPreviewer>("ViewGridInfo");
            ContainerFactory.Register<CardPreviewer, IPreviewer>("ViewCardInfo");
            ContainerFactory.Register<TreePreviewer, IPreviewer>("ViewTreeInfo");
            ContainerFactory.Register<CustomHtmlPreviewer, IPreviewer>("ViewCustomHtmlInfo");
            ContainerFactory.Register<RazorHtmlPreviewer, IPreviewer>("ViewRazorHtmlInfo");

            #endregion

            ContainerFactory.Register<TemplatePreviewer, IPreviewer>("ViewTemplateInfo");
            ContainerFactory.Register<ChartPreviewer, IPreviewer>("ViewChartInfo");
            ContainerFactory.Register<GaugePreviewer, IPreviewer>("ViewGaugeInfo");

            // Unnamed registrations expose the grid and template previewers through their own
            // interfaces as well.
            ContainerFactory.Register<GridPreviewer, IGridPreviewer>();
            ContainerFactory.Register<TemplatePreviewer, ITemplatePreviewer>();
        }

        public void Dispose()
        {
        }

        #endregion
    }
}
