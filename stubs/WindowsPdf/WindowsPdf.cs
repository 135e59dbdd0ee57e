// Stand-in for the Windows PDF renderer (Windows.Data.Pdf), the WinRT stream interface and the
// AsRandomAccessStream extension, which are not on these machines. The rendering is handed to
// poppler-utils: pdfinfo for the page count and sizes, pdftoppm for the pixels.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Windows.Storage.Streams;

namespace Windows.Storage.Streams
{
    public interface IRandomAccessStream : IDisposable
    {
        System.IO.Stream Stream { get; }
    }
}

namespace System.IO
{
    public static class WindowsRuntimeStreamExtensions
    {
        private sealed class RandomAccessStream : IRandomAccessStream
        {
            public RandomAccessStream(Stream stream) { Stream = stream; }
            public Stream Stream { get; }
            public void Dispose() { }
        }

        public static IRandomAccessStream AsRandomAccessStream(this Stream stream) => new RandomAccessStream(stream);
    }
}

namespace Windows.Data.Pdf
{
    public sealed class PdfPageRenderOptions
    {
        public uint DestinationWidth { get; set; }
        public uint DestinationHeight { get; set; }
    }

    public sealed class PdfDocument
    {
        private readonly string pdfPath;
        private readonly List<System.Drawing.SizeF> pageSizes = new List<System.Drawing.SizeF>();

        private PdfDocument(string path) { pdfPath = path; }

        public uint PageCount => (uint)pageSizes.Count;

        /// <summary>
        /// Copies the stream to a temporary file and reads each page's size in points from pdfinfo.
        /// A file that poppler cannot read throws.
        /// </summary>
        public static Task<PdfDocument> LoadFromStreamAsync(IRandomAccessStream inputStream) {
            return Task.Run(() => {
                var doc = new PdfDocument(System.IO.Path.GetTempFileName());
                AppDomain.CurrentDomain.ProcessExit += (sender, e) => System.IO.File.Delete(doc.pdfPath);
                using (var file = System.IO.File.Create(doc.pdfPath)) {
                    inputStream.Stream.Position = 0;
                    inputStream.Stream.CopyTo(file);
                }
                var pages = Regex.Match(Poppler.Run("pdfinfo", $"\"{doc.pdfPath}\""), @"^Pages:\s+(\d+)", RegexOptions.Multiline);
                if (!pages.Success)
                    throw new Exception("pdfinfo could not read the page count");
                var info = Poppler.Run("pdfinfo", $"-f 1 -l {pages.Groups[1].Value} \"{doc.pdfPath}\"");
                foreach (Match m in Regex.Matches(info, @"^Page\s+\d+\s+size:\s+([\d.]+) x ([\d.]+) pts", RegexOptions.Multiline))
                    doc.pageSizes.Add(new System.Drawing.SizeF(float.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture), float.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture)));
                return doc;
            });
        }

        public PdfPage GetPage(uint pageIndex) => new PdfPage(pdfPath, pageIndex, pageSizes[(int)pageIndex]);
    }

    public sealed class PdfPage : IDisposable
    {
        private readonly string pdfPath;
        private readonly uint index;

        internal PdfPage(string path, uint pageIndex, System.Drawing.SizeF sizeInPoints) {
            pdfPath = path;
            index = pageIndex;
            // Device-independent pixels, 96 per inch.
            Size = new System.Drawing.SizeF(sizeInPoints.Width * 96f / 72f, sizeInPoints.Height * 96f / 72f);
        }

        public System.Drawing.SizeF Size { get; }

        /// <summary>Writes the page as PNG at the destination size into the stream.</summary>
        public Task RenderToStreamAsync(IRandomAccessStream outputStream, PdfPageRenderOptions options) {
            return Task.Run(() => {
                var prefix = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                var page = index + 1;
                Poppler.Run("pdftoppm", $"-png -singlefile -f {page} -l {page} -scale-to-x {options.DestinationWidth} -scale-to-y {options.DestinationHeight} \"{pdfPath}\" \"{prefix}\"");
                var bytes = System.IO.File.ReadAllBytes(prefix + ".png");
                System.IO.File.Delete(prefix + ".png");
                outputStream.Stream.Write(bytes, 0, bytes.Length);
            });
        }

        /// <summary>
        /// Dispose does nothing in this stub, because the page holds only a path, an index and a
        /// size, while the Windows PdfPage frees its native page when disposed.
        /// </summary>
        public void Dispose() { }
    }

    internal static class Poppler
    {
        internal static string Run(string tool, string arguments) {
            var startInfo = new ProcessStartInfo(tool, arguments) {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            using (var process = Process.Start(startInfo)) {
                var output = process.StandardOutput.ReadToEnd();
                var error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                if (process.ExitCode != 0)
                    throw new Exception($"{tool} failed: {error}");
                return output;
            }
        }
    }
}
