/*
 * Passes each request to one of three injected services: text by key to localization, pictures by
 * key and size to the picture service, and document picture choice to the controller.
 */
using System.Drawing;

using OblaTec.BW2Browser;

using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls
{
	internal class ResourceManager: IResourceManager
	{
		private readonly ILocalizationService localizationService;
		private readonly IPictureService pictureService;
		private readonly IDocumentPictureController documentPictureController;
		
		/// <summary>
		/// Services are stored without checks, so a null one fails only when its method is called.
		/// </summary>
		public ResourceManager(ILocalizationService localizationService,
		                       IPictureService pictureService,
		                       IDocumentPictureController documentPictureController)
		{
			this.localizationService = localizationService;
			this.pictureService = pictureService;
			this.documentPictureController = documentPictureController;
		}
		
		public string GetLocalizableText(string key)
		{
			return this.localizationService.GetText(key);
		}
		
		public Image GetPicture(string key, Size size)
		{
			return this.pictureService.GetPicture(key, size);
		}
		
		public Image SelectDocumentPicture(IInteractive interactive)
		{
			return this.documentPictureController.SelectPicture(interactive);
		}
	}
}
