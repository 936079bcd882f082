/*
 * Runs the console program as a child process under mono against a disk image built by sfdisk,
 * mkfs.fat and mcopy, and compares its standard output with expected text. Each test instance
 * works in its own temporary folder, which Dispose deletes. MakeDisk fills that folder with source
 * files and the image, and RunConsole starts the program with the folder as working directory. Run
 * underlies both and fails the test on a nonzero exit code. Line rebuilds one padded listing row,
 * so expected output can be written from names and sizes.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace CSConsoleSample.Tests
{
    /// <summary>
    /// Runs CSConsoleSample.exe under Mono, as its users do, on a disk image made with sfdisk,
    /// mkfs.fat and mcopy: a FAT partition and a second, Linux one that holds no FAT.
    /// </summary>
    public class ConsoleTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets a fresh random folder. It
        /// also receives extracted files, since RunConsole starts the program there.
        /// </summary>
        readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
        readonly byte[] longFile = new byte[70000];

        public ConsoleTests()
        {
            // The fixed seed gives the same 70000 bytes on each run, and the extraction test
            // compares the extracted file with this array byte for byte.
            new Random(7).NextBytes(longFile);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        static string Run(string file, string args, string cwd, string input = null)
        {
            // Standard input is redirected only when there is input to send. Standard error is not
            // redirected, so only standard output appears in the returned text and in the failure
            // message.
            var psi = new ProcessStartInfo(file, args) { WorkingDirectory = cwd, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = input != null };
            using (var p = Process.Start(psi))
            {
                if (input != null)
                {
                    p.StandardInput.Write(input);
                    // Closing the stream gives the child end of input, which sfdisk needs before
                    // it stops reading its script.
                    p.StandardInput.Close();
                }
                // Reading all output before WaitForExit stops a child that fills the output pipe
                // from blocking while this side waits for it to exit.
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                Assert.True(p.ExitCode == 0, file + " " + args + " failed: " + output);
                return output;
            }
        }

        string RunConsole(params string[] args)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CSConsoleSample.exe");
            // Each argument is wrapped in double quotes, so names with spaces, such as the long
            // file name, reach the program as one argument.
            return Run("mono", "\"" + exe + "\" " + string.Join(" ", Array.ConvertAll(args, a => "\"" + a + "\"")), dir);
        }

        /// <summary>Root: zeta.txt, Alpha.txt (in that directory order) and Sub holding a long name and b.TXT.</summary>
        string MakeDisk()
        {
            string src = Directory.CreateDirectory(Path.Combine(dir, "src")).FullName;
            Directory.CreateDirectory(Path.Combine(src, "Sub"));
            File.WriteAllText(Path.Combine(src, "zeta.txt"), "zeta");
            File.WriteAllText(Path.Combine(src, "Alpha.txt"), "alpha!");
            File.WriteAllBytes(Path.Combine(src, "Sub", "A long file name.bin"), longFile);
            File.WriteAllText(Path.Combine(src, "Sub", "b.TXT"), "b");
            string disk = Path.Combine(dir, "disk.img");
            using (var f = File.Create(disk))
                f.SetLength(20 << 20);
            // sfdisk counts in 512-byte sectors, so the first partition starts at 2048 × 512 = 1
            // MiB, the same place that mkfs.fat's --offset 2048 and mcopy's @@1M point to. The
            // type 83 partition gets no file system, and the expected listing shows "unable to
            // open file" for it.
            Run("sfdisk", "-q \"" + disk + "\"", dir, "label: dos\nstart=2048, size=16384, type=6\nstart=18432, size=10000, type=83\n");
            Run("mkfs.fat", "-F 16 --offset 2048 -n DISKLABEL \"" + disk + "\" 16384", dir);
            // Runs in src so the names can be given relative, and -s copies Sub recursively into
            // the image root.
            Run("mcopy", "-i \"" + disk + "@@1M\" -s zeta.txt Alpha.txt Sub ::/", src);
            return disk;
        }

        static string Line(string prefix, string name, string value)
        {
            // The value starts at column 60 whatever the prefix: with prefix " " and "B.TXT", the
            // name is padded to 59 characters. PadRight never truncates, so a name of 60
            // characters or more runs straight into the value.
            return prefix + name.PadRight(60 - prefix.Length) + value + "\n";
        }

        [Fact]
        public void NoArgumentPrintsUsage()
        {
            string output = RunConsole();
            Assert.StartsWith("CsConsoleSample : C# sample of WinImage SDK\n", output);
            Assert.Contains("CsConsoleSample <big_image_file> [filename_to_extract] [location_to_extract]", output);
        }

        [Fact]
        public void ListsEachPartitionSortedWithDotEntriesFirst()
        {
            string disk = MakeDisk();
            // Entries are sorted ignoring case, and each subdirectory's listing follows its own
            // row, indented by one space and starting with . and .. entries. All-lowercase names
            // come back as upper-case short names, while mixed-case names keep their case.
            string expected = "processing file :" + disk + "\n"
                + "number of partition = 2\n"
                + "opened partition number 0  Label: DISKLABEL\n"
                + "list content of directory : \n"
                + Line("", "Alpha.txt", "6")
                + Line("", "Sub", "<DIR>")
                + "list content of directory : Sub\\\n"
                + Line(" ", ".", "<DIR>")
                + Line(" ", "..", "<DIR>")
                + Line(" ", "A long file name.bin", "70000")
                + Line(" ", "B.TXT", "1")
                + Line("", "ZETA.TXT", "4")
                + "\n"
                + "unable to open file\n"
                + "\n";
            Assert.Equal(expected, RunConsole(disk));
        }

        [Fact]
        public void ExtractsTheNamedFileIgnoringCase()
        {
            string disk = MakeDisk();
            Directory.CreateDirectory(Path.Combine(dir, "out"));
            // The name differs from the stored one only in case, and "out" is relative to the
            // working directory.
            string output = RunConsole(disk, "a LONG file name.bin", "out");
            // The progress text follows the file's listing row directly, so extraction happens
            // while the listing is being printed.
            Assert.Contains(Line(" ", "A long file name.bin", "70000") + "--> extracting :          00 %", output);
            Assert.Contains("100 % File created : A long file name.bin\n", output);
            Assert.Equal(longFile, File.ReadAllBytes(Path.Combine(dir, "out", "A long file name.bin")));

            // Without a folder the file lands in the working directory.
            Assert.Contains("100 % File created : B.TXT\n", RunConsole(disk, "b.txt"));
            Assert.Equal("b", File.ReadAllText(Path.Combine(dir, "B.TXT")));
        }

        [Fact]
        public void MissingImageHasNoPartition()
        {
            // A missing image still exits with code 0, since Run asserts that, and it prints only
            // the partition count.
            Assert.Equal("processing file :nothing.img\nnumber of partition = 0\n", RunConsole("nothing.img"));
        }
    }
}
