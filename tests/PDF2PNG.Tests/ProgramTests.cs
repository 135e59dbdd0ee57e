/*
 * Runs Program.Main in-process on small PDFs built by hand, capturing its console output and
 * checking the exit code, the messages and the name and pixel size of every PNG written. xUnit
 * builds a new instance for each test, so each test gets its own fresh temp folder. Console.SetOut
 * and SetError change process-wide state, which is why the assembly turns off test
 * parallelization.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PDF2PNG.Tests
{
    public class ProgramTests
    {
        private readonly string folder = Path.Combine(Path.GetTempPath(), "pdf2png-test-" + Guid.NewGuid().ToString("N"));

        public ProgramTests() { Directory.CreateDirectory(folder); }

        /// <summary>Writes a PDF with one empty page for each size in points.</summary>
        private string WritePdf(string name, params (int width, int height)[] pages) {
            var objects = new List<string> {
                "<< /Type /Catalog /Pages 2 0 R >>",
                $"<< /Type /Pages /Kids [{string.Join(" ", pages.Select((p, i) => $"{i + 3} 0 R"))}] /Count {pages.Length} >>"
            };
            objects.AddRange(pages.Select(p => $"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {p.width} {p.height}] >>"));
            var pdf = new StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            for (var i = 0; i < objects.Count; i++) {
                offsets.Add(pdf.Length);
                pdf.Append($"{i + 1} 0 obj\n{objects[i]}\nendobj\n");
            }
            var xref = pdf.Length;
            // Each xref entry must be exactly 20 bytes, for example "0000000123 00000 n \n". Entry
            // 0 is the required free-list head, so the table has one row more than there are
            // objects.
            pdf.Append($"xref\n0 {objects.Count + 1}\n0000000000 65535 f \n");
            foreach (var offset in offsets)
                pdf.Append($"{offset:0000000000} 00000 n \n");
            pdf.Append($"trailer\n<< /Size {objects.Count + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
            var path = Path.Combine(folder, name);
            File.WriteAllText(path, pdf.ToString(), Encoding.ASCII);
            return path;
        }

        private (int code, string output, string error) Run(params string[] args) {
            var output = new StringWriter();
            var error = new StringWriter();
            var (oldOut, oldError) = (Console.Out, Console.Error);
            Console.SetOut(output);
            Console.SetError(error);
            // Restoring the console in finally keeps a throwing Main from leaving later tests
            // writing into this test's buffers.
            try {
                return (Program.Main(args), output.ToString(), error.ToString());
            }
            finally {
                Console.SetOut(oldOut);
                Console.SetError(oldError);
            }
        }

        /// <summary>The written PNGs in name order, each as its pixel width.</summary>
        private List<string> Written(string outputFolder) {
            // Entries read as "name:WxH", sorted by path so the order follows the zero-padded page
            // numbers. The using block disposes each image so the file is not left locked.
            return Directory.GetFiles(outputFolder).OrderBy(p => p).Select(p => {
                using (var image = Image.FromFile(p))
                    return $"{Path.GetFileName(p)}:{image.Width}x{image.Height}";
            }).ToList();
        }

        [Fact]
        public void EachPageBecomesANumberedPngAtTheDpi() {
            // At 150 dpi a 612x792 pt page gives 612*150/72 = 1275 by 1650. The 842x595 page gives
            // 1754 by 1239, since 595*150/72 ≈ 1239.6 and the expected value is cut down, not
            // rounded up.
            var pdf = WritePdf("doc.pdf", (612, 792), (842, 595), (612, 792));
            var output = Path.Combine(folder, "out");
            Assert.Equal(0, Run(pdf, output, "150").code);
            Assert.Equal(new[] { "doc_0001.png:1275x1650", "doc_0002.png:1754x1239", "doc_0003.png:1275x1650" }, Written(output));
        }

        [Theory]
        [InlineData("2-", "144,216")]
        [InlineData("1,3-", "72,216")]
        [InlineData("-1", "72")]
        [InlineData("*", "72,144,216")]
        [InlineData("4", "")]
        public void PageSelectionPicksThosePagesAndNumbersThemWithoutGaps(string pages, string widths) {
            // At 72 dpi pixels equal points, so each page is identified by its width alone: 72,
            // 144 or 216.
            var pdf = WritePdf("doc.pdf", (72, 72), (144, 72), (216, 72));
            var output = Path.Combine(folder, "out");
            Assert.Equal(0, Run(pdf, output, "72", pages).code);
            // Output files are numbered 1, 2 and so on in output order, not by source page, so
            // "2-" expects doc_0001 at 144 and doc_0002 at 216. Page "4" is beyond the three pages
            // and still exits 0, giving an empty list.
            var expected = widths.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select((w, i) => $"doc_{i + 1:0000}.png:{w}x72");
            Assert.Equal(expected, Written(output));
        }

        [Fact]
        public void WrongInputReturnsOneWithItsMessage() {
            var pdf = WritePdf("doc.pdf", (72, 72));
            var output = Path.Combine(folder, "out");
            var missing = Path.Combine(folder, "none.pdf");
            // The missing-file case passes only the PDF path. The rest reach the DPI and
            // page-range checks, where "0" breaks the lower bound and "1-2-3" has two dashes.
            var cases = new[] {
                (new[] { missing }, $"指定されたPDFファイルが存在しません(PDF={missing})"),
                (new[] { pdf, output, "abc" }, "DPIは数値を設定してください"),
                (new[] { pdf, output, "72", "0" }, "ページ番号は1以上の整数で指定してください"),
                (new[] { pdf, output, "72", "1-2-3" }, "ページ指定の書式に誤りがあります")
            };
            foreach (var (args, message) in cases) {
                var (code, _, error) = Run(args);
                Assert.Equal((1, message), (code, error.Trim()));
            }
            // Directory.GetFiles throws on a missing folder, so this passes only if the out folder
            // exists after these runs yet holds no file.
            Assert.Empty(Directory.GetFiles(output));
        }

        [Fact]
        public void NoArgumentsPrintsTheUsage() {
            var (code, output, _) = Run();
            Assert.Equal(1, code);
            Assert.StartsWith("[使い方]", output);
        }
    }
}
