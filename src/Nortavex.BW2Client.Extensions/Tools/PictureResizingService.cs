using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.Tools;

/// <summary>
/// Provides picture resizing functionality with support for different resizing modes,
/// aspect ratio preservation, and format conversion.
/// </summary>
public class PictureResizingService : IPictureResizingService
{
    /// <summary>
    /// Resizes a bitmap image to the specified dimensions using the specified resizing mode.
    /// The image is centered and maintains its aspect ratio within the target dimensions.
    /// </summary>
    /// <param name="bitmap">The source bitmap to resize.</param>
    /// <param name="width">The target width in pixels.</param>
    /// <param name="height">The target height in pixels.</param>
    /// <param name="mode">The resizing mode that determines how the image should be resized.</param>
    /// <returns>A new bitmap with the resized image, or the original bitmap if no resizing is needed.</returns>
    public Bitmap Resize(Bitmap bitmap, int width, int height, PictureResizingMode mode)
    {
        // Early exit conditions
        if (bitmap.Width == width && bitmap.Height == height)
        {
            // The same instance is returned, so a caller that disposes the result also disposes
            // the input.
            return bitmap;
        }

        // Fit only shrinks: an image already inside the box is returned unchanged, never enlarged.
        if (mode == PictureResizingMode.ShrinkToTarget && bitmap.Width <= width && bitmap.Height <= height)
        {
            return bitmap;
        }

        // The canvas always has the requested size; any area the scaled image does not cover stays
        // transparent.
        var resizedBitmap = new Bitmap(width, height);
        using var graphics = Graphics.FromImage(resizedBitmap);

        // Configure high-quality interpolation
        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;

        var sourceWidth = bitmap.Width;
        var sourceHeight = bitmap.Height;

        // Calculate new dimensions while maintaining aspect ratio
        var newWidth = 0;
        var newHeight = 0;

        // Calculate scaling ratio
        var ratio = Convert.ToDouble(sourceHeight) / Convert.ToDouble(sourceWidth);

        // Compares height-to-width ratios: e.g. 400x800 into 200x200 gives 2.0 > 1.0, so height
        // limits and width becomes 200 / 2.0 = 100.
        if (ratio > Convert.ToDouble(height) / Convert.ToDouble(width))
        {
            // Height is the limiting factor
            newHeight = height;
            // Math.Min keeps rounding from pushing the width past the target.
            newWidth = Math.Min(Convert.ToInt32(Convert.ToDouble(newHeight) / ratio), width);
        }
        else
        {
            // Width is the limiting factor
            newWidth = width;
            newHeight = Math.Min(Convert.ToInt32(Convert.ToDouble(newWidth) * ratio), height);
        }

        // Center the image in the target dimensions
        var left = Math.Abs(width - newWidth) >> 1; // Divide by 2 using bit shift
        var top = Math.Abs(height - newHeight) >> 1;

        graphics.DrawImage(bitmap, left, top, newWidth, newHeight);
        return resizedBitmap;
    }

    /// <summary>
    /// Resizes image data from a byte array to the specified dimensions and format.
    /// The image is processed in memory and returned as a new byte array.
    /// </summary>
    /// <param name="content">The source image data as a byte array.</param>
    /// <param name="width">The target width in pixels.</param>
    /// <param name="height">The target height in pixels.</param>
    /// <param name="mode">The resizing mode that determines how the image should be resized.</param>
    /// <param name="formatMode">The format mode that determines the output format of the resized image.</param>
    /// <returns>The resized image as a byte array in the specified format.</returns>
    public byte[] Resize(byte[] content, int width, int height, PictureResizingMode mode, ImageFormatMode formatMode)
    {
        using var inputStream = new MemoryStream(content);
        using var sourceBitmap = new Bitmap(inputStream);
        // When no resize is needed this is the same object as sourceBitmap, so it is disposed
        // twice.
        using var resizedBitmap = this.Resize(sourceBitmap, width, height, mode);
        using var outputStream = new MemoryStream();

        // RawFormat is read from the source bitmap, so Original keeps the input encoding; any
        // other mode writes PNG.
        var outputFormat = formatMode == ImageFormatMode.KeepOriginalImageFormat
            ? sourceBitmap.RawFormat
            : ImageFormat.Png;

        resizedBitmap.Save(outputStream, outputFormat);
        return outputStream.ToArray();
    }
}
