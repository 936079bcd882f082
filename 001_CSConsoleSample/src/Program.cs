/*
 * Lists the directory tree of each partition in a disk image file and extracts any file whose name
 * matches a given name. Main reads the arguments, processfile gets the partition list from the
 * Wimadll wrapper, processpartition opens a handle for each partition, and ProcessDirectory walks
 * the tree recursively through that handle, which keeps the current directory and a shared listing
 * buffer. The walk relies on a fixed call order: refresh the buffer, enter a subdirectory,
 * recurse, step back, then refresh again. While a file is extracted, WimExtractCB receives events
 * and prints a padded progress percentage.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace CSConsoleSample
{
    class Program
    {

        /// <summary>
        /// Handed to ExtractFileCB as a delegate. It prints only for the one event code tested
        /// below and returns 0 in every case.
        /// </summary>
        private static int WimExtractCB(uint dwEvent, uint dwEventParam, uint dwWin32Err, int lpParam, int lpUserParam)
        {
            if (dwEvent == 2147418122) //WF_EV_WIM_RETRIEVE_DATA)
            {
                Console.Write("");
                String t = dwEventParam.ToString();
                // Pads the percentage to three characters: 5 becomes "05" and then " 05", 42
                // becomes " 42", and 100 stays "100".
                if (t.Length < 2)  t = "0" + t;
                if (t.Length < 3)  t = " " + t;
                Console.Write(t);
                Console.Write(" %");
            }
            return 0;
        }

        private static void ProcessDirectory(System.IntPtr hima, string curdir, string prefixline, bool fIsSubDir, string file_to_extract, string path_to_extract)
        {
            Console.Write("list content of directory : ");   
            Console.Write(curdir);
            Console.WriteLine("");  
            int size = 0;
            int i;
            int l;
            // Loads the current directory's entries into the handle's buffer and sets size to
            // their count, so GetBufferDirInfoItem can then read them by index.
            Wimadll.RefreshInternalBufferDirInfo(hima, 73, ref size);
            for (i = 0; i < size; i++)
            {
                Wimadll.DIRINFO dirInfo = new Wimadll.DIRINFO();
                Wimadll.GetBufferDirInfoItem(hima, ref dirInfo, i);
                String longname = new String(dirInfo.longname);
                // longname is a fixed-size char array, so the text is cut at the first NUL to drop
                // the unused tail.
                int index = longname.IndexOf('\0');
                if (index > 0)
                {
                    longname = longname.Remove(index);
                }
                Console.Write(prefixline);
                Console.Write(longname);

                l = longname.Length;
                // Pads with spaces so that prefix, name and padding total 60 columns. With a
                // one-space prefix and a 10-character name, 49 spaces are written. Longer names
                // get no padding.
                while (l < (60 - prefixline.Length))
                {
                    Console.Write(" ");
                    l++;
                }

                if (dirInfo.fIsSubDir == true)
                {
                    Console.Write("<DIR>");
                    Console.WriteLine("");
                    // Inside subdirectories the "." and ".." entries are skipped, because
                    // recursing into them would revisit the same directory or its parent without
                    // end.
                    if ((fIsSubDir) && ((longname == ".") ||(longname=="..")))
                    { }
                    else
                    {
                        Wimadll.ChDirPos(hima, 52, (int)dirInfo.uiPosInDir);
                        ProcessDirectory(hima, curdir + longname + "\\", prefixline + " ", true, file_to_extract, path_to_extract);
                        Wimadll.ChDir(hima, 51);
                        // The recursive call refilled the shared buffer with the child's entries,
                        // so the parent's listing and size must be reloaded before the loop reads
                        // item i+1.
                        Wimadll.RefreshInternalBufferDirInfo(hima, 73, ref size);
                    }
                }
                else
                {
                    Console.Write(dirInfo.dwSize);
                    Console.WriteLine("");
                    // The comparison ignores case. An empty file_to_extract never matches a
                    // non-empty name, so nothing is extracted.
                    if (String.Compare(longname, file_to_extract, true) == 0)
                    {
                        Console.Write("--> extracting :         ");
                        StringBuilder name = new StringBuilder(260);
                        Wimadll.WimCB adlgProc = new Wimadll.WimCB(WimExtractCB);
                        // name receives the created file's name, with room for 260 characters as
                        // set above.
                        Wimadll.ExtractFileCB(hima, adlgProc, IntPtr.Zero, dirInfo.uiPosInDir, path_to_extract, name);
                        Console.Write(" File created : ");  
                        Console.Write(name.ToString());
                        Console.WriteLine("");
                    }
                }

     
            }
        }

        private static void processpartition(String filename, Wimadll.PARTDESC partdesc, int numpart_show, String file_to_extract, String path_to_extract)
        {

            IntPtr hima = Wimadll.OpenLargeImageFile(IntPtr.Zero, filename, (partdesc.dwPosPartition * 512), (partdesc.dwPosPartition / 8388608), true);
            
            // A zero handle is treated as a failed open, and the partition is skipped.
            if (hima.ToInt64() != 0)
            {
                Console.Write("opened partition number ");
                Console.Write(numpart_show);
                StringBuilder label = new StringBuilder(16);
                Wimadll.GetLabel(hima, label);
                Console.Write("  Label: ");
                Console.WriteLine(label.ToString());

                // The walk starts at the handle's current directory with an empty path and prefix,
                // so top-level entries are printed without indentation.
                ProcessDirectory(hima, "", "", false, file_to_extract, path_to_extract);
              
                // Frees the handle after the walk. This only runs when the open succeeded.
                Wimadll.DeleteIma(hima);
            }
            else
            {
                Console.WriteLine("unable to open file");
            }

            Console.WriteLine("");  

        }

        
        private static void processfile(String filename, String file_to_extract, String path_to_extract)
        {
            int pNumberPart = 0;
            int pNumberFat32=0;
            int maxpart = 32;
            int i;
            int numpart;
            Wimadll.PARTDESCArray vp = new Wimadll.PARTDESCArray();

            // Returns the count used to index vp.partItem. maxpart is passed along as the limit.
            numpart = Wimadll.MakePartitionList(filename, "", ref pNumberPart , ref pNumberFat32, maxpart, ref vp);
            Console.Write("number of partition = ");   
            Console.Write(numpart);
            Console.WriteLine("");   

            for (i = 0; i < numpart; i++)
            {
                // The zero-based index i is what gets displayed, so the first partition shows as
                // number 0.
                processpartition(filename, vp.partItem[i], i, file_to_extract, path_to_extract);
            }


        }



        static void Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("CsConsoleSample : C# sample of WinImage SDK");
                Console.WriteLine("");
                Console.WriteLine("usage:");
                Console.WriteLine("CsConsoleSample <big_image_file> [filename_to_extract] [location_to_extract]");
                Console.WriteLine("where:");
                Console.WriteLine("  big_image_file : full pathname of an uncompressed drive image. Can be");
                Console.WriteLine("     Virtual PC/Server VHD file or VMWare VMDK file");
                Console.WriteLine("  filename_to_extract (optional) : a filename you want extract (without wildcard)");
                Console.WriteLine("  location_to_extract (optional) : path where you want extract");
            }
            else
            {

                Console.Write("processing file :");   
                Console.Write(args[0]);
                Console.WriteLine("");  

                // When arguments are missing, an empty name (which extracts nothing) and the
                // current directory "." are used.
                if (args.Length > 1)
                {

                    if (args.Length > 2)
                        processfile(args[0], args[1], args[2]);
                    else
                        processfile(args[0], args[1], ".");
                    }
                else
                    processfile(args[0], "", ".");
                }
            }

        }
}
