/*
 * Builds new GDI+ images: one method stamps a half-size copy of a second image onto the
 * bottom-right quarter of a copy of the main image, and the other lays a list of images side by
 * side in one strip. Both return a new image that the caller must dispose. On any failure they
 * dispose what they had created and rethrow.
 */
using System;
using System.Drawing;
using System.Collections.Generic;

namespace AlreLor.Imageing
{
    public class ImageHelpers
    {
        /// <summary>
        /// Private, so the class is used only through its static methods.
        /// </summary>
        private ImageHelpers() { }

        public static Image CombineImagesForToolbarButtons(Image mainImage, Image imageToCombine)
        {
            Image returnImage = null;
            Image overLayImage = null;
            try
            {
                // h holds the width and w the height, and each is halved on its own axis: a 32x32
                // image gets a 16x16 overlay drawn at (16,16), while a width of 33 gives a
                // 16-pixel overlay at x=16 and leaves a one-pixel column uncovered.
                var h = mainImage.Width;
                var w = mainImage.Height;

                // Drawing goes onto a clone, so mainImage itself is left unchanged.
                returnImage = (Image)mainImage.Clone();
                overLayImage = new Bitmap(imageToCombine, h / 2, w / 2);
                using (var g = Graphics.FromImage(returnImage))
                {
                    g.DrawImage(overLayImage, new Point(h / 2, w / 2));
                }
                overLayImage.Dispose();
            }
            //Catch before exiting.
            catch (Exception exc)
            {
                // Disposes any partial results so that a failure leaks no GDI+ objects.
                returnImage?.Dispose();
                overLayImage?.Dispose();
                throw exc;
            }
            //Return finished image.
            return returnImage;
        }

        public static Image CombineImages(List<Image> images)
        {
            Image returnImage = null;
            try
            {
                Int32 width = 0;
                Int32 height = 0;
                foreach ( var img in images)
                {
                    width += img.Width;
                    height = img.Height > height ? img.Height : height;
                }

                // The width is the sum of the widths and the height is the tallest height: images
                // of 16x16 and 24x20 give 40x20, with the second drawn from x=16 and the shorter
                // one top-aligned over a transparent background. An empty list asks for a 0x0
                // Bitmap, which GDI+ rejects with an exception.
                returnImage = new Bitmap(width, height);

                using (Graphics g = Graphics.FromImage(returnImage))
                {
                    g.Clear(Color.Transparent);

                    int offset = 0;
                    foreach (Image image in images)
                    {
                        // Drawing into an explicit rectangle keeps each image at its pixel size.
                        g.DrawImage(image, new Rectangle(offset, 0, image.Width, image.Height));
                        offset += image.Width;
                    }
                }

                return returnImage;
            }
            //Catch before exiting.
            catch (Exception exc)
            {
                returnImage?.Dispose();
                throw exc;
            }
        }
    }
}
