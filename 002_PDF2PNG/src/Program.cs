/*
 * Converts a PDF into one PNG file per page from the command line, and prints usage and returns 1
 * when no arguments are given. Main hands the arguments to _mainasync, which checks the PDF path,
 * picks or creates the output folder, parses the DPI and turns the page specification into
 * zero-based inclusive ranges. Perform then loads the PDF through Windows.Data.Pdf and renders
 * each selected page to an in-memory image. ConvertToBitmapSource turns that image into a WPF
 * BitmapSource, and SavePng encodes it to disk.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Windows.Data.Pdf;
using Windows.Storage.Streams;

namespace PDF2PNG
{
    public class Program
    {
        /// <summary>
        /// Frees the GDI bitmap handle that ConvertToBitmapSource gets from GetHbitmap.
        /// </summary>
        [DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        public static int Main(string[] args) {
            if (args.Length < 1) {
                Console.Out.WriteLine("[使い方]");
                Console.Out.WriteLine("PDF2PNG 変換元PDFファイルのパス [PNGファイルの保存先フォルダ] [DPI] [ページ指定]\n");
                Console.Out.WriteLine("・PNGファイルの保存先フォルダ省略時、変換元PDFファイルの存在するフォルダにPNG保存用フォルダを作成して使用");
                Console.Out.WriteLine($"　生成されるフォルダ名: 《変換元PDFファイル名から拡張子を取り除いたもの》_《タイムスタンプYYYYMMDDHHMMSS形式》");
                Console.Out.WriteLine("・DPI省略時、デフォルト値として300を使用");
                Console.Out.WriteLine("・ページ指定省略時、全ページをPNGファイルとして保存");
                Console.Out.WriteLine();
                Console.Out.WriteLine("[ページ指定の書式例]");
                Console.Out.WriteLine(" *        : 全ページを保存します(デフォルト)");
                Console.Out.WriteLine(" 1        : 1ページ目のみを保存します");
                Console.Out.WriteLine(" 2-5      : 2～5ページ目を保存します");
                Console.Out.WriteLine(" 1,3-     : 1ページ目、および3ページ目以降の全ページを保存します");
                Console.Out.WriteLine(" -100     : 100ページ目までの全ページを保存します");
                Console.Out.WriteLine();
                Console.Out.WriteLine("・PNGファイル名のサフィックスは、ページ番号ではなく保存されたPNGファイルの通し番号となります");
                Console.Out.WriteLine("・指定されたページが存在しない場合、エラーにはならず無視されます");
                return 1;
            }

            // Blocks on the async path so the process exit code is the value that path returns.
            return _mainasync(args).Result;
        }

        private static async Task<int> _mainasync(string[] args) {
            var pdfPath = args[0];
            if (!File.Exists(pdfPath)) {
                Console.Error.WriteLine($"指定されたPDFファイルが存在しません(PDF={pdfPath})");
                return 1;
            }

            // With no folder argument, a timestamped folder is used next to the PDF, e.g.
            // report.pdf gives report_20240101123000 in the same directory.
            var saveFolderPath = args.Length >= 2 ? args[1] : Path.Combine(Path.GetDirectoryName(pdfPath), $"{Path.GetFileNameWithoutExtension(pdfPath)}_{DateTime.Now:yyyyMMddHHmmss}");
            // CreateDirectory returns a DirectoryInfo, and its Exists tells whether the folder is
            // there after the call.
            if (!Directory.Exists(saveFolderPath) && !Directory.CreateDirectory(saveFolderPath).Exists) {
                Console.Error.WriteLine($"保存先ディレクトリの作成に失敗しました(PATH={saveFolderPath})");
                return 1;
            }

            if (!int.TryParse(args.Length >= 3 ? args[2] : "300", out var dpi)) {
                Console.Error.WriteLine("DPIは数値を設定してください");
                return 1;
            }

            // Holds zero-based inclusive page ranges; an empty list means every page.
            var targetPages = new List<(uint from, uint to)>();
            if (args.Length >= 4) {
                foreach (var r in args[3].Trim().Split(',')) {
                    // A "*" anywhere drops the ranges parsed so far and stops parsing, so every
                    // page is saved.
                    if (r == "*") {
                        targetPages.Clear();
                        break;
                    }

                    var fromTo = r.Split('-');
                    if (fromTo.Length == 1) {
                        if (!uint.TryParse(r, out var pn)) {
                            Console.Error.WriteLine("ページ指定の書式に誤りがあります");
                            return 1;
                        }
                        if (pn == 0) {
                            Console.Error.WriteLine("ページ番号は1以上の整数で指定してください");
                            return 1;
                        }
                        // A single page number n becomes the range (n-1, n-1).
                        targetPages.Add((pn - 1, pn - 1));
                    }
                    else if (fromTo.Length == 2) {
                        // An empty start means page 1, so "-100" gives the range (0, 99).
                        if (!uint.TryParse(fromTo[0].Length == 0 ? "1" : fromTo[0], out var from)) {
                            Console.Error.WriteLine("ページ指定の書式に誤りがあります");
                            return 1;
                        }
                        // An empty end means uint.MaxValue, so "3-" covers every page from the
                        // third to the last.
                        if (!uint.TryParse(fromTo[1].Length == 0 ? uint.MaxValue.ToString() : fromTo[1], out var to)) {
                            Console.Error.WriteLine("ページ指定の書式に誤りがあります");
                            return 1;
                        }
                        if (from == 0 || to == 0) {
                            Console.Error.WriteLine("ページ番号は1以上の整数で指定してください");
                            return 1;
                        }
                        targetPages.Add((from - 1, to - 1));
                    }
                    else {
                        Console.Error.WriteLine("ページ指定の書式に誤りがあります");
                        return 1;
                    }
                }
            }

            return await new Program().Perform(pdfPath, saveFolderPath, dpi, targetPages);
        }

        /// <summary>
        /// Returns 0 once the selected pages are written. Pages outside every range are skipped,
        /// and overlapping ranges still write a page only once because the loop visits each page a
        /// single time.
        /// </summary>
        public async Task<int> Perform(string pdfpath, string saveFolderPath, int dpi = 300, List<(uint from, uint to)> targetPages = null) {
            var pdfFileName = Path.GetFileNameWithoutExtension(pdfpath);
            // Reads the whole PDF into memory and wraps it as the random-access stream that
            // PdfDocument.LoadFromStreamAsync expects.
            using (var ms = new MemoryStream(File.ReadAllBytes(pdfpath)))
            using (var raStream = ms.AsRandomAccessStream()) {
                var doc = await PdfDocument.LoadFromStreamAsync(raStream);
                uint nOutput = 0;
                for (uint pn = 0; pn < doc.PageCount; ++pn) {
                    if (targetPages != null && targetPages.Count > 0) {
                        bool skip = true;
                        foreach (var (from, to) in targetPages) {
                            if (pn >= from && pn <= to) {
                                skip = false;
                                break;
                            }
                        }
                        if (skip)
                            continue;
                    }

                    // The file suffix counts saved files, not page numbers, e.g. saving pages 3
                    // and 7 gives _0001 and _0002.
                    var path = Path.Combine(saveFolderPath, $"{pdfFileName}_{nOutput + 1:0000}.png");
                    using (var page = doc.GetPage(pn))
                    using (var pageStream = new MemoryStream())
                    using (var outRaStream = pageStream.AsRandomAccessStream()) {
                        var pdfPageRenderOptions = new PdfPageRenderOptions();
                        // Divides the page size by 4/3 (96/72) and then scales by dpi/72, e.g. a
                        // width of 816 at 300 DPI gives 816 / (4/3) = 612, and 612 × 300/72 = 2550
                        // pixels.
                        pdfPageRenderOptions.DestinationWidth = (uint)(page.Size.Width / (4.0 / 3.0) * (dpi / 72.0));
                        pdfPageRenderOptions.DestinationHeight = (uint)(page.Size.Height / (4.0 / 3.0) * (dpi / 72.0));
                        await page.RenderToStreamAsync(outRaStream, pdfPageRenderOptions);
                        using (var img = Image.FromStream(pageStream)) {
                            SavePng(ConvertToBitmapSource(img as Bitmap), path);
                        }
                    }

                    ++nOutput;
                }
            }

            return 0;
        }

        static System.Windows.Media.Imaging.BitmapSource ConvertToBitmapSource(Bitmap bmp) {
            // Redraws the decoded image onto a new Bitmap of the same size, then passes that copy
            // to WPF as an HBITMAP.
            using (var tmpBmp = new Bitmap(bmp.Width, bmp.Height)) {
                using (var g = Graphics.FromImage(tmpBmp)) {
                    g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height);
                    var hBitmap = tmpBmp.GetHbitmap();
                    var bitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromWidthAndHeight(bmp.Width, bmp.Height));
                    // The BitmapSource has already been built from the handle, so the handle can
                    // be freed here; skipping this would leave one GDI handle behind for each
                    // page.
                    Program.DeleteObject(hBitmap);
                    return bitmapSource;
                }
            }
        }

        static bool SavePng(System.Windows.Media.Imaging.BitmapSource bitmapSource, string pngFilePath) {
            // FileMode.Create replaces any existing file with the same name.
            using (var fs = new FileStream(pngFilePath, FileMode.Create)) {
                var encoder = new System.Windows.Media.Imaging.PngBitmapEncoder();
                encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapSource));
                encoder.Save(fs);
                fs.Flush();
            }

            // Always returns true; failures surface as exceptions from the stream or the encoder.
            return true;
        }
    }
}
