using System.Globalization;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// The picture shown beside each cell: the block's name and, when the block has an attribute field, the field
    /// text under it. Null for a missing block.
    /// </summary>
    public static class BuildPreviews
    {
        public static BitmapImage BuildPreview(Common.Block block, bool includeField)
        {
            if (block == null || string.IsNullOrWhiteSpace(block.Name)) return null;

            string text = includeField && !string.IsNullOrWhiteSpace(block.Field) ? block.Name + "\n" + block.Field : block.Name;
            var visual = new DrawingVisual();
            using (DrawingContext dc = visual.RenderOpen())
            {
                dc.DrawRectangle(Brushes.White, new Pen(Brushes.Gray, 1), new Rect(0, 0, 96, 96));
                var formatted = new FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                    new Typeface("Segoe UI"), 11, Brushes.Black, 1.0) { MaxTextWidth = 88, TextAlignment = TextAlignment.Center };
                dc.DrawText(formatted, new Point(4, (96 - formatted.Height) / 2));
            }
            var bitmap = new RenderTargetBitmap(96, 96, 96, 96, PixelFormats.Pbgra32);
            bitmap.Render(visual);

            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            var stream = new MemoryStream();
            encoder.Save(stream);
            stream.Position = 0;

            var image = new BitmapImage();
            image.BeginInit();
            image.CacheOption = BitmapCacheOption.OnLoad;
            image.StreamSource = stream;
            image.EndInit();
            image.Freeze();
            return image;
        }
    }
}
