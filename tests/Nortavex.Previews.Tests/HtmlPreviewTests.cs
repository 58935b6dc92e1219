using System.Drawing;
using Moq;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Controls;
using Nortavex.Previews.Models;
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
            new Startup().Init();
            var previewer = ContainerFactory.GetItem<IPreviewer>("ViewCustomHtmlInfo");
            previewer.Init(provider.Object, new PreviewInfo { Name = "Notes", ViewType = new ViewCustomHtmlInfo(() => System.Threading.Tasks.Task.FromResult("<p>Note</p>")) });

            Assert.IsType<TitleContenHtmlViewerControl>(previewer.GetControl(Color.White));
        }
    }
}
