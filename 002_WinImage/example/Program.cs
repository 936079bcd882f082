/*
 * Opens an ISO image named on the command line and prints its label and totals. It then selects
 * either the whole image or each path given after the destination, and extracts the selection
 * there. It returns 0 on success, and on any failure it prints the cause from LastError and
 * returns 1.
 */
using System;
using System.IO;
using WinImage;

namespace WinImageExample
{
	/// <summary>
	/// WinImageExample &lt;image.iso&gt; &lt;destination&gt; [path in image ...]: extracts the given
	/// paths, or the whole image, with the progress window.
	/// </summary>
	class Program
	{
		/// <summary>
		/// Windows Forms, which draws the extraction progress window, needs a single-threaded
		/// apartment on this thread.
		/// </summary>
		[STAThread]
		static int Main(string[] args)
		{
			if (args.Length < 2)
			{
				Console.WriteLine("usage: WinImageExample <image.iso> <destination> [path in image ...]");
				return 1;
			}

			using (ISOImage image = new ISOImage(Path.GetFullPath(args[0])))
			{
				if (image.ImageRoot == null)
				{
					Console.WriteLine(image.LastError.ErrorCause);
					return 1;
				}

				Console.WriteLine("Label: " + image.Label);
				Console.WriteLine(image.TotalFiles + " files, " + image.TotalFolders + " folders, " + image.TotalSize + " bytes");
				if (args.Length == 2)
					image.ImageRoot.Selected = true;
				for (int i = 2; i < args.Length; i++)
				{
					IsoObject entry = image.ImageRoot.Children.LocateValue(args[i]);
					if (entry == null)
					{
						Console.WriteLine("Not in the image: " + args[i]);
						return 1;
					}
					entry.Selected = true;
				}

				if (!image.ExtractFiles(Path.GetFullPath(args[1])))
				{
					Console.WriteLine(image.LastError.ErrorCause);
					return 1;
				}
				Console.WriteLine(image.SelectedFiles + " files and " + image.SelectedFolders + " folders extracted to " + args[1]);
				return 0;
			}
		}
	}
}
