/*
 * Tests for the HTML previewers resolved from the container by view type name: a custom HTML
 * preview must produce its viewer control, and a Razor preview with a title must show the title
 * text as a Label. Both use a mocked data provider backed by a logged-in portal.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Moq;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Controls;
using Nortavex.Previews.Models;
using OblaTec.BW2Browser;
using Xunit;

namespace Nortavex.Previews.Tests
{
    public class HtmlPreviewTests
    {
        [Fact]
        public void HtmlPreviewCreatesItsViewControl()
        {
            var provider = new Mock<IPreviewDataProvider>();
            provider.Setup(p => p.Portal).Returns(LoggedInPortal.Begin());
            // Init registers the previewers, keyed by the name of the view type class they handle.
            new Startup().Init();
            var previewer = ContainerFactory.GetItem<IPreviewer>("ViewCustomHtmlInfo");
            // The custom HTML view takes a delegate that supplies the HTML asynchronously.
            previewer.Init(provider.Object, new PreviewInfo { Name = "Notes", ViewType = new ViewCustomHtmlInfo(() => System.Threading.Tasks.Task.FromResult("<p>Note</p>")) });

            Assert.IsType<TitleContenHtmlViewerControl>(previewer.GetControl(Color.White));
        }

        /// <summary>
        /// Yields the control and then every descendant, depth first, each parent before its
        /// children.
        /// </summary>
        private static IEnumerable<Control> WithChildren(Control control) => new[] { control }.Concat(control.Controls.Cast<Control>().SelectMany(WithChildren));

        [Fact]
        public void RazorPreviewWithATitleShowsTheTitle()
        {
            var provider = new Mock<IPreviewDataProvider>();
            provider.Setup(p => p.Portal).Returns(LoggedInPortal.Begin());
            // The Razor previewer also reads a trace source and user settings from the provider,
            // so both are mocked.
            provider.Setup(p => p.PreviewTrace).Returns(new TraceSource("Previews"));
            provider.Setup(p => p.UserSettings).Returns(Mock.Of<IUserSetting>());
            // The Razor engine's startup runs before the previews' startup.
            new HtmlRazorEngine.Startup().Init();
            new Startup().Init();
            var previewer = ContainerFactory.GetItem<IPreviewer>("ViewRazorHtmlInfo");
            previewer.Init(provider.Object, new PreviewInfo { Name = "Order", ViewType = new ViewRazorHtmlInfo { Title = new ViewRazorHtmlTitleInfo { Text = "Order 42", Body = "<b>@Model[\"Name\"]</b>" }, Body = "<p>@Model[\"Name\"]</p>" } });

            // The title may sit anywhere in the control tree, so all descendants are searched for
            // a Label with that text.
            Assert.Contains(WithChildren(previewer.GetControl(Color.White)).OfType<Label>(), label => label.Text == "Order 42");
        }
    }
}
