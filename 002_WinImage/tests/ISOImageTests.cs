/*
 * Builds small ISO 9660 images with genisoimage and checks how ISOImage reads them. The tests
 * cover entry keys and parent links, totals and sizes summed from files up to folders, selection
 * that spreads from a folder to its contents, and lookups by key and by path. They also cover the
 * TreeView display, the label, and extraction both silent and through the progress window. Each
 * test gets its own temporary folder from xUnit's per-test instance, MakeIso writes the same
 * source tree and image there, and ClickInDialogs answers any window that extraction opens.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using WinImage;
using WinImageSample;
using Xunit;

namespace WinImage.Tests
{
    /// <summary>
    /// ISOImage on ISO 9660 images made by genisoimage:
    /// DOCS\(A.TXT 300, B.TXT 200, SUB\C.BIN 5000), EMPTY\ and README.TXT 100, which read as
    /// root:D0 DOCS, root:D0:F0 A.TXT, root:D0:F1 B.TXT, root:D0:D1 SUB, root:D0:D1:F2 C.BIN,
    /// root:D2 EMPTY and root:F3 README.TXT.
    /// </summary>
    public class ISOImageTests : IDisposable
    {
        readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
        readonly byte[] cbin = new byte[5000];

        public ISOImageTests()
        {
            // The fixed seed gives the same 5000 bytes on each run, and extracted C.BIN is
            // compared against them.
            new Random(3).NextBytes(cbin);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// The folder is not created in advance, since extraction is expected to make it;
        /// ExtractionRefusals creates it only to plant an existing file.
        /// </summary>
        string Dest
        {
            get { return Path.Combine(dir, "out"); }
        }

        string MakeIso(int bigFile = 0)
        {
            string src = Path.Combine(dir, "src");
            Directory.CreateDirectory(Path.Combine(src, "DOCS", "SUB"));
            Directory.CreateDirectory(Path.Combine(src, "EMPTY"));
            File.WriteAllText(Path.Combine(src, "README.TXT"), new string('r', 100));
            File.WriteAllText(Path.Combine(src, "DOCS", "A.TXT"), new string('a', 300));
            File.WriteAllText(Path.Combine(src, "DOCS", "B.TXT"), new string('b', 200));
            File.WriteAllBytes(Path.Combine(src, "DOCS", "SUB", "C.BIN"), cbin);
            // The big file makes EMPTY no longer empty. Only the cancel test uses it, with 64 MiB,
            // so that extraction runs long enough for Cancel to be clicked.
            if (bigFile > 0)
                File.WriteAllBytes(Path.Combine(src, "EMPTY", "BIG.BIN"), new byte[bigFile]);
            string iso = Path.Combine(dir, "cd.iso");
            var p = Process.Start(new ProcessStartInfo("genisoimage", "-quiet -V MYCD -o \"" + iso + "\" \"" + src + "\"") { UseShellExecute = false });
            p.WaitForExit();
            Assert.Equal(0, p.ExitCode);
            return iso;
        }

        /// <summary>Closes every window that opens while action runs, clicking its button named click.</summary>
        static void ClickInDialogs(string click, Action action)
        {
            // A Windows Forms timer ticks on this thread's message loop, so it runs only while
            // action is pumping messages, as a modal window or message box does. The 1 ms interval
            // makes it check again on nearly every pass.
            var timer = new Timer { Interval = 1 };
            timer.Tick += delegate
            {
                // ToList takes a copy, because clicking can close a form and change OpenForms
                // while it is being walked.
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    foreach (Button b in f.Controls.OfType<Button>().Where(b => b.Text == click))
                        b.PerformClick();
            };
            timer.Start();
            action();
            timer.Stop();
        }

        [Fact]
        public void ReadsTheWholeTree()
        {
            using (var iso = new ISOImage(MakeIso()))
            {
                Assert.Equal("cd.iso", iso.ImageFileName);
                Assert.Equal(4, iso.TotalFiles);
                Assert.Equal(3, iso.TotalFolders);
                // 5600 = 100 + 300 + 200 + 5000.
                Assert.Equal(5600, iso.TotalSize);
                // Folders and files are numbered by separate counters that run through the whole
                // image, and each key extends its parent's key after a colon. DOCS is D0, SUB D1
                // and EMPTY D2, so the root holds D0, D2 and F3. The keys are sorted because
                // dictionary order is not fixed.
                Assert.Equal(new[] { "root:D0", "root:D2", "root:F3" }, iso.ImageRoot.Children.Keys.OrderBy(k => k));
                Assert.Equal(new[] { "A.TXT", "B.TXT", "SUB" }, iso.Files["root:D0"].Children.Values.Select(o => o.LongName).OrderBy(n => n));
                // A folder's Size sums everything beneath it: 300 + 200 + 5000 = 5500.
                Assert.Equal(5500, iso.Files["root:D0"].Size);
                Assert.Equal(5000, iso.Files["root:D0:D1"].Size);
                IsoObject c = iso.Files["root:D0:D1:F2"];
                Assert.Equal("C.BIN", c.LongName);
                Assert.Equal(IsoObject.ObjType.otFile, c.ObjectType);
                Assert.Equal(iso.Files["root:D0:D1"], c.Parent);
            }
        }

        [Fact]
        public void MissingImageSetsLastError()
        {
            var iso = new ISOImage(Path.Combine(dir, "none.iso"));
            Assert.Equal(WinImageError.EType.InvalidData, iso.LastError.ErrorType);
            Assert.StartsWith("Specified Image Does Not Exist Or Is Not Accessible.", iso.LastError.ErrorCause);
            Assert.Null(iso.ImageRoot);
            Assert.False(iso.ExtractFiles(Dest));
            // ExtractFiles on an image that did not load fails at once and replaces the
            // constructor's error with its own.
            Assert.Equal("No Image Loaded For File Extraction.", iso.LastError.ErrorCause);
        }

        [Fact]
        public void DisplayImageFillsTheTreeByKey()
        {
            using (var iso = new ISOImage(MakeIso()))
            using (var tree = new TreeView())
            {
                iso.DisplayImage(tree);
                TreeNode top = Assert.IsType<ThreeStateTreeNode>(tree.Nodes.Cast<TreeNode>().Single());
                Assert.Equal("cd.iso", top.Text);
                Assert.Equal("root", top.Name);
                Assert.Equal("C.BIN", tree.Nodes.Find("root:D0:D1:F2", true).Single().Text);
                // Nodes are named by key, so Find reaches any depth; the 7 nodes under root are
                // the 3 folders and 4 files.
                Assert.Equal(7, tree.Nodes.Find("root", false).Single().Nodes.Cast<TreeNode>().Sum(n => 1 + n.GetNodeCount(true)));
            }
        }

        [Fact]
        public void SelectionRollsUpAndLookUpsFindEntries()
        {
            using (var iso = new ISOImage(MakeIso()))
            {
                iso.Files["root:D0"].Selected = true;
                // Selecting DOCS selects everything in it: files A, B and C, plus folders DOCS and
                // SUB, the folder itself included.
                Assert.Equal(3, iso.SelectedFiles);
                Assert.Equal(2, iso.SelectedFolders);
                Assert.Equal(5500, iso.SelectedSize);
                iso.Files["root:D0:F1"].Selected = false;
                iso.Files["root:F3"].Selected = true;
                Assert.Equal(3, iso.SelectedFiles);
                // Selection is now A, C and README: 300 + 5000 + 100 = 5400.
                Assert.Equal(5400, iso.SelectedSize);
                iso.Files["root:D0"].Selected = false;
                // Deselecting DOCS clears its contents too, leaving only README.
                Assert.Equal(1, iso.SelectedFiles);
                Assert.Equal(0, iso.SelectedFolders);
                Assert.Equal(100, iso.SelectedSize);

                // Path lookup accepts both / and \ and ignores case.
                Assert.Equal("root:D0:D1:F2", iso.ImageRoot.Children.LocateValue("docs/Sub\\c.bin").Key);
                Assert.True(iso.ImageRoot.Children.ContainsValue("DOCS\\A.TXT"));
                Assert.False(iso.ImageRoot.Children.ContainsValue("DOCS\\NONE.TXT"));
                // A path that goes through a file finds nothing.
                Assert.Null(iso.ImageRoot.Children.LocateValue("README.TXT\\X"));
                Assert.True(iso.Files.ContainsKey("root:D0:D1:F2"));
                Assert.False(iso.Files.ContainsKey("root:D0:D9"));
                Assert.False(iso.Files.ContainsKey("root:F3:F0"));
                Assert.Null(iso.Files["root:D9"]);
                Assert.Null(iso.Files["root:F3:F0"]);

                // Removing a selected file takes it out of the counts, sizes and selection.
                iso.Files["root:D0:D1"].Selected = true;
                iso.Files.Remove("root:D0:D1:F2");
                Assert.False(iso.Files.ContainsKey("root:D0:D1:F2"));
                // Removal updates the ancestors: SUB has no files left, DOCS drops to 300 + 200,
                // and the total drops to 500 + 100. The selection is back to README alone.
                Assert.Equal(0, iso.Files["root:D0:D1"].FileCount);
                Assert.Equal(500, iso.Files["root:D0"].Size);
                Assert.Equal(600, iso.TotalSize);
                Assert.Equal(1, iso.SelectedFiles);
                Assert.Equal(100, iso.SelectedSize);
            }
        }

        [Fact]
        public void SilentExtractionWritesTheSelection()
        {
            using (var iso = new ISOImage(MakeIso()))
            {
                // Silent extracts without the progress window.
                iso.Silent = true;
                iso.Files["root:D0:D1"].Selected = true;
                iso.Files["root:F3"].Selected = true;
                Assert.True(iso.ExtractFiles(Dest), iso.LastError.ErrorCause);
                // Selecting SUB alone still recreates its parent DOCS in the destination, but not
                // DOCS's other files, and the unselected EMPTY is not created.
                Assert.Equal(cbin, File.ReadAllBytes(Path.Combine(Dest, "DOCS", "SUB", "C.BIN")));
                Assert.Equal(new string('r', 100), File.ReadAllText(Path.Combine(Dest, "README.TXT")));
                Assert.False(File.Exists(Path.Combine(Dest, "DOCS", "A.TXT")));
                Assert.False(Directory.Exists(Path.Combine(Dest, "EMPTY")));
            }
        }

        [Fact]
        public void ExtractionRefusals()
        {
            using (var iso = new ISOImage(MakeIso()))
            {
                iso.Silent = true;
                Assert.False(iso.ExtractFiles(Dest));
                Assert.Equal("No Files Or Folders Selected For Extraction.", iso.LastError.ErrorCause);

                // An existing file that is not selected is no reason to refuse.
                Directory.CreateDirectory(Dest);
                // Three bytes of old text, so a length of 100 later shows the file was replaced.
                File.WriteAllText(Path.Combine(Dest, "README.TXT"), "old");
                iso.Overwrite = ISOImage.OverwriteType.NO;
                iso.Files["root:D0:F0"].Selected = true;
                Assert.True(iso.ExtractFiles(Dest), iso.LastError.ErrorCause);
                iso.Files["root:D0:F0"].Selected = false;

                iso.Files["root:F3"].Selected = true;
                Assert.False(iso.ExtractFiles(Dest));
                Assert.Equal("One Or More Files Already Exist In The Destination Directory.", iso.LastError.ErrorCause);
                iso.Overwrite = ISOImage.OverwriteType.PROMPT;
                // Silent mode cannot show a prompt, so PROMPT is refused and the old file is left
                // as it was.
                Assert.False(iso.ExtractFiles(Dest));
                Assert.StartsWith("Prompting For Overwrite Is Not Allowed", iso.LastError.ErrorCause);
                Assert.Equal("old", File.ReadAllText(Path.Combine(Dest, "README.TXT")));
                iso.Overwrite = ISOImage.OverwriteType.YES;
                Assert.True(iso.ExtractFiles(Dest));
                Assert.Equal(100, new FileInfo(Path.Combine(Dest, "README.TXT")).Length);
            }
        }

        [Fact]
        public void EntryOutsideTheDestinationIsRefused()
        {
            string path = MakeIso();
            byte[] data = File.ReadAllBytes(path);
            string image = Encoding.ASCII.GetString(data);
            // ASCII decoding gives one character per byte, so the string index is the byte offset
            // in the image. The replacement has the same 12 characters as "README.TXT;1", so the
            // directory record keeps its length and the entry now reads as ../EVIL.T.
            int at = image.IndexOf("README.TXT;1", StringComparison.Ordinal);
            Encoding.ASCII.GetBytes("../EVIL.T;1\0").CopyTo(data, at);
            File.WriteAllBytes(path, data);
            using (var iso = new ISOImage(path))
            {
                iso.Silent = true;
                iso.ImageRoot.Children.Values.Single(o => o.LongName == "../EVIL.T").Selected = true;
                Assert.False(iso.ExtractFiles(Dest));
                Assert.Equal(WinImageError.EType.InvalidData, iso.LastError.ErrorType);
                Assert.StartsWith("Image Entry Lies Outside The Destination Directory", iso.LastError.ErrorCause);
                Assert.False(File.Exists(Path.Combine(dir, "EVIL.T")));
            }
        }

        [Fact]
        public void ProgressWindowExtractsAndCloses()
        {
            using (var iso = new ISOImage(MakeIso()))
            {
                iso.ImageRoot.Selected = true;
                // Without Silent, ExtractFiles shows the progress window and returns only after
                // the window has closed, so no form is left open. Selecting the root also creates
                // the empty folder EMPTY.
                Assert.True(iso.ExtractFiles(Dest), iso.LastError.ErrorCause);
                Assert.Equal(cbin, File.ReadAllBytes(Path.Combine(Dest, "DOCS", "SUB", "C.BIN")));
                Assert.True(Directory.Exists(Path.Combine(Dest, "EMPTY")));
                Assert.Empty(Application.OpenForms);

                // An existing file, and the overwrite prompt answered No.
                iso.Overwrite = ISOImage.OverwriteType.PROMPT;
                bool res = true;
                // Every file now exists, so PROMPT asks, and answering No ends with the same error
                // as OverwriteType.NO.
                ClickInDialogs("No", () => res = iso.ExtractFiles(Dest));
                Assert.False(res);
                Assert.Equal("One Or More Files Already Exist In The Destination Directory.", iso.LastError.ErrorCause);
            }
        }

        [Fact]
        public void ProgressWindowCancelAborts()
        {
            // 64 << 20 bytes is a 64 MiB file, which keeps extraction running long enough for the
            // timer to click Cancel.
            using (var iso = new ISOImage(MakeIso(64 << 20)))
            {
                iso.ImageRoot.Selected = true;
                bool res = true;
                ClickInDialogs("Cancel", () => res = iso.ExtractFiles(Dest));
                Assert.False(res);
                Assert.Equal("Operation Aborted By The User.", iso.LastError.ErrorCause);
                Assert.False(File.Exists(Path.Combine(Dest, "EMPTY", "BIG.BIN")));
                Assert.False(File.Exists(Path.Combine(Dest, "README.TXT")));
            }
        }

        [Fact]
        public void LabelIsReadAndSetUntilDisposed()
        {
            // The image is not in a using block, so its properties can be read after Dispose.
            var iso = new ISOImage(MakeIso());
            Assert.Equal("MYCD", iso.Label);
            iso.Label = "RENAMED";
            Assert.Equal("RENAMED", iso.Label);
            iso.Dispose();
            // After Dispose the label reads as empty, the tree is gone and the totals are zero.
            Assert.Equal("", iso.Label);
            Assert.Null(iso.ImageRoot);
            Assert.Equal(0, iso.TotalFiles);
        }
    }
}
