using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using Encoder = System.Drawing.Imaging.Encoder;

namespace Nortavex.DocumentServer
{
	public class ImageConversions
	{
		// List of supported files is here https://msdn.microsoft.com/en-us/library/system.drawing.imaging.imagecodecflags(v=vs.110).aspx
		public static void SaveAsMultipageTiff(List<String> inputFileNames, ref string outputFileName)
		{
			// With an empty list nothing is written and outputFileName stays unchanged.
			if (inputFileNames.Count <= 0)
			{
				return;
			}

			// The TIFF encoder
			ImageCodecInfo TIFFEncoder;

			// Parameters for SaveAdd() and SaveFlush()
			Encoder SaveEncoder;

			// Parameters for Save()
			Encoder CompressEncoder;

			EncoderParameters EncoderParams = new EncoderParameters(2);

			// The TIFF image encoder
			TIFFEncoder = GetEncoderInfo("image/tiff");

			// Create an encoder parameter object for the SaveAdd() and
			// SaveFlush() methods ... has to be of type MultiFrame
			SaveEncoder = new Encoder(Encoder.SaveFlag.Guid);

			// Create an encoder parameter object for the Save() method
			CompressEncoder = new Encoder(Encoder.Compression.Guid);

			// Create an EncoderParameters object to store the required
			// encoder parameters for the Save() method
			EncoderParams.Param[0] = new EncoderParameter(CompressEncoder, Convert.ToInt64(EncoderValue.CompressionLZW));

			// Since there are 2 encoder parameters, save this option in the
			// EncoderParams object that was just created.
			EncoderParams.Param[1] = new EncoderParameter(SaveEncoder, Convert.ToInt64(EncoderValue.MultiFrame));

			EncoderParameters EncoderParamsAdd = new EncoderParameters(1);

			// Record the encoder paramater to save TIFF file
			EncoderParamsAdd.Param[0] = new EncoderParameter(SaveEncoder, Convert.ToInt64(EncoderValue.FrameDimensionPage));

			EncoderParameters EncoderParamsFlush = new EncoderParameters(1);

			// Record the parameter to flush the Bitmap's resources
			// upon the last write to the TIFF file, so that it may
			// be closed without resulting in an error
			EncoderParamsFlush.Param[0] = new EncoderParameter(SaveEncoder, Convert.ToInt64(EncoderValue.Flush));

			Image OutputImage = null;
			try
			{
				bool isFirstFile = true;
				// Save the first image with Save() with encode info, then
				// all successive images with SaveAdd() with frame info.
				foreach (var filePath in inputFileNames)
				{
					var images = ImageConversions.GetAllPages(filePath);
					try
					{
						foreach (var image in images)
						{
							// isFirstFile is true only for the first page of all input, not of
							// each file; that page creates the file and later pages are appended
							// as frames.
							if (isFirstFile)
							{
								isFirstFile = false;
								OutputImage = new Bitmap(image);
								// With no output name given, a temporary file is used and its path
								// is returned through the ref parameter.
								if (string.IsNullOrEmpty(outputFileName))
								{
									outputFileName = Path.GetTempFileName();
								}
								OutputImage.Save(outputFileName, TIFFEncoder, EncoderParams);
								continue;
							}

							using (var pageCopy = new Bitmap(image))
							{
								OutputImage.SaveAdd(pageCopy, EncoderParamsAdd);
							}
						}
					}
					finally
					{
						foreach (var image in images)
						{
							image.Dispose();
						}
					}
				}
				if (OutputImage != null)
				{
					// The final flush closes the multi-frame file; without it the TIFF stays
					// incomplete and locked.
					OutputImage.SaveAdd(EncoderParamsFlush);
				}
				return;
			}
			catch (Exception Exc)
			{
				throw Exc;
			}
			finally
			{
				if (OutputImage != null)
				{
					OutputImage.Dispose();
					OutputImage = null;
				}
			}
		}

		// Returns the image codec info for file-type conversion
		private static ImageCodecInfo GetEncoderInfo(String mimeType)
		{
			int count = 0;
			ImageCodecInfo[] encoders = null;

			// Get the array of available encoders
			encoders = ImageCodecInfo.GetImageEncoders();

			// Look for the specified encoder and return it to the caller
			for (count = 0; count < encoders.Length; count++)
			{
				if (encoders[count].MimeType == mimeType)
					return encoders[count];
			}
			return null;
		}

		public static List<Image> GetAllPages(string file)
		{
			// Find number of frames in the TIFF file
			var allPages = new List<Image>();
			// Throws on a missing file or an unreadable image format; the cast expects a bitmap
			// image.
			using (var bitmap = (Bitmap)Image.FromFile(file))
			{
				int count = bitmap.GetFrameCount(FrameDimension.Page);
				for (var i = 0; i < count; i++)
				{
					// Select one frame
					bitmap.SelectActiveFrame(FrameDimension.Page, i);

					using (MemoryStream memStream = new MemoryStream())
					{
						// Save that frame to memory
						bitmap.Save(memStream, ImageFormat.Tiff);

						// We can now load the file a second time,
						// as it is its own file and not based
						// upon memory owned by another application
						// and we can then get at the image, regardless
						// of pixel format
						using (var myTmpImage = Image.FromStream(memStream))
						{
							// Finally, add the page to the list
							allPages.Add(new Bitmap(myTmpImage));
						}
					}
				}
			}
			// The caller owns the returned images and must dispose them.
			return allPages;
		}
	}
}
