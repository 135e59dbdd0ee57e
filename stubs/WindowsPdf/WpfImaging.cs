// Stand-in for the WPF imaging members that PDF2PNG uses (PresentationCore is not in Mono):
// a BitmapSource holds a System.Drawing bitmap taken from the HBITMAP and is saved as PNG.
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;

namespace System.Windows
{
    public struct Int32Rect
    {
        public static Int32Rect Empty => new Int32Rect();
    }
}

namespace System.Windows.Media.Imaging
{
    public class BitmapSource
    {
        internal BitmapSource(Bitmap bitmap) { Bitmap = bitmap; }
        internal Bitmap Bitmap { get; }
    }

    public sealed class BitmapFrame : BitmapSource
    {
        private BitmapFrame(Bitmap bitmap) : base(bitmap) { }
        public static BitmapFrame Create(BitmapSource source) => new BitmapFrame(source.Bitmap);
    }

    public sealed class BitmapSizeOptions
    {
        internal int Width { get; private set; }
        internal int Height { get; private set; }
        public static BitmapSizeOptions FromWidthAndHeight(int pixelWidth, int pixelHeight) => new BitmapSizeOptions { Width = pixelWidth, Height = pixelHeight };
    }

    public sealed class PngBitmapEncoder
    {
        public IList<BitmapFrame> Frames { get; } = new List<BitmapFrame>();
        public void Save(IO.Stream stream) => Frames[0].Bitmap.Save(stream, ImageFormat.Png);
    }
}

namespace System.Windows.Interop
{
    public static class Imaging
    {
        /// <summary>Copies the bitmap behind the handle, scaled to the size the options give.</summary>
        public static Media.Imaging.BitmapSource CreateBitmapSourceFromHBitmap(IntPtr bitmap, IntPtr palette, Int32Rect sourceRect, Media.Imaging.BitmapSizeOptions sizeOptions) {
            using (var image = Image.FromHbitmap(bitmap))
                return new Media.Imaging.BitmapSource(new Bitmap(image, sizeOptions.Width, sizeOptions.Height));
        }
    }
}
