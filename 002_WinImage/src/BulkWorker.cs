using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;
using ProgressDialog;
using System.IO;

namespace WinImage
{
	class BulkWorker
	{
		private Wimadll.WimCB CallBack;
		private IntPtr iImgHandle = IntPtr.Zero;
		// Used to track the progress when the operation stack hits DWEV_NEXTFILE - at this point we will use the
		// Primary progress bar to track the progress through the list of files to be extracted.
		private const int DWEV_NEXTFILE = 0x7FFF0010;
		private int iProcCount;
		public IsoObject Root;
		public bool Success;
		private string Action = "";
		// 1 continues the operation, 2 aborts it.
		private int iCBResult = 1;
		
		public string Destination = "";
		public ProgressDialog.IProgressCallback ProgDisplay;
		public WinImageError LastError = new WinImageError();
		
		public BulkWorker(IntPtr Handle)
		{
			iImgHandle = Handle;
			// The delegate is kept in a field so it lives as long as the native library may call
			// it.
			CallBack = new Wimadll.WimCB(Progress);
		}

		/// <summary>
		/// Extracts the selected files to the destination.
		/// </summary>
		public void ExtractFiles()
		{
			if (ProgDisplay != null)
			{
				ProgDisplay.Begin(true);
				// The primary range counts selected files plus selected folders, matching one
				// DWEV_NEXTFILE for each.
				ProgDisplay.SetRange_Primary (0, Root.SelectedFiles + Root.SelectedFolders);
				ProgDisplay.SetRange_Secondary(0, 100);
				ProgDisplay.SetCaption("Extracting Files");
			}

			Action = "Extracting: ";
			try
			{
				Success = ExtFiles(Destination, Root);
			}
			catch (InvalidDataException ex)
			{
				LastError.ErrorCause = ex.Message;
				LastError.ErrorSource = "ExtractFiles";
				LastError.ErrorType = WinImageError.EType.InvalidData;
				Success = false;
			}
			catch (InvalidOperationException ex)
			{
				LastError.ErrorCause = ex.Message;
				LastError.ErrorSource = "ExtractFiles";
				LastError.ErrorType = WinImageError.EType.InvalidOperation;
				Success = false;
			}
			catch (Exception ex)
			{
				LastError.ErrorCause = ex.Message;
				LastError.ErrorSource = "ExtractFiles";
				LastError.ErrorType = WinImageError.EType.Other;
				Success = false;
			}
			if (ProgDisplay != null)
			{
				ProgDisplay.End();
			}
		}

		/// <summary>
		/// Extracts the files requested from the active image.
		/// </summary>
		/// <param name="sDestPath"></param>
		/// <param name="isoCurParent"></param>
		/// <returns></returns>
		private bool ExtFiles(string sDestPath, IsoObject isoCurParent)
		{
			bool bRes = true;
			foreach (IsoObject isoCurNode in isoCurParent.Children)
			{
				if (iCBResult == 2)
				{
					bRes = false;
					break;
				}

				// Check if we have selected this node or one more children.  If we did not select it, and it has no selected children
				// then we should move on to the next in the list.
				if (!isoCurNode.Selected && !isoCurNode.SelectedChildren)
					continue;

				if (isoCurNode.ObjectType == IsoObject.ObjType.otDir)
				{
					// Entry names come from the image, so each target path must stay within the
					// destination folder.
					string sSubDir = CombineWithin(sDestPath, isoCurNode.LongName);
					
					if (!Directory.Exists(sSubDir))
						Directory.CreateDirectory(sSubDir);

					// A folder that only holds ticked children moves the bar only through those
					// children.
					if (isoCurNode.Selected)
						iCBResult = CallBack(DWEV_NEXTFILE, (uint)++iProcCount, 0, 0, 0);

					if (iCBResult == 2)
					{
						bRes = false;
						break;
					}

					// Set the folders Contents Position so we're extracting the correct stuff.
					if (isoCurNode.SelectedChildren)
					{
						Wimadll.ChszDir(iImgHandle, isoCurNode.ShortName);

						// And then call the Extraction method for this directory.
						bRes = bRes && ExtFiles(sSubDir, isoCurNode);
						Wimadll.ChDir(iImgHandle, 51);
					}
				}
				else
				{
					string sDestFile = CombineWithin(sDestPath, isoCurNode.LongName);
					StringBuilder strNameOfFileAfterExtraction = new StringBuilder(260);

					if (File.Exists(sDestFile))
						File.Delete(sDestFile);

					// Once bRes is false, the short-circuit skips all later extractions, though
					// the loop keeps running and still reports progress.
					bRes = bRes && Wimadll.ExtractFileCB (iImgHandle, CallBack, IntPtr.Zero,
															isoCurNode.Position, sDestPath, strNameOfFileAfterExtraction);
					iCBResult = CallBack(DWEV_NEXTFILE, (uint)++iProcCount, 0, 0, 0);
					if (iCBResult == 2)
					{
						bRes = false;
						break;
					}
				}
			}

			// An abort is thrown at every level of the walk, so the user abort reaches
			// ExtractFiles as an exception.
			if (iCBResult == 2)
				throw new Exception("Operation Aborted By The User.");

			return bRes;
		}

		/// <summary>
		/// Combines an entry name from the image with a folder and makes sure the result lies within that folder.
		/// </summary>
		private static string CombineWithin(string sBasePath, string sName)
		{
			char[] cSeps = new char[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar };
			string sBase = Path.GetFullPath(sBasePath).TrimEnd(cSeps) + Path.DirectorySeparatorChar;
			string sFull = Path.GetFullPath(Path.Combine(sBasePath, sName));
			// A separator is added to both sides so a sibling such as "C:\\out2" cannot match the
			// base "C:\\out".
			if (!(sFull.TrimEnd(cSeps) + Path.DirectorySeparatorChar).StartsWith(sBase, StringComparison.OrdinalIgnoreCase))
				throw new InvalidDataException("Image Entry Lies Outside The Destination Directory: " + sName);
			return sFull;
		}

		private int Progress(uint dwEvent, uint dwEventParam, uint dwWin32Err, int lpParam, int lpUserParam)
		{
			switch (dwEvent)
			{
				case DWEV_NEXTFILE: // Operation Stack has hit DWEV_NEXT_FILE, just increment the Primary progress bar by 1.
					if (ProgDisplay != null)
						ProgDisplay.Increment_Primary(1);
					break;
				case 0x7FFF000A:
					if (ProgDisplay != null)
					{
						// With two stages the library's per-file progress fills the secondary bar,
						// leaving the primary bar for the item count.
						if (ProgDisplay.Stages == 2)
							ProgDisplay.StepTo_Secondary((int)dwEventParam);
						else
							ProgDisplay.StepTo_Primary((int)dwEventParam);
						Wimadll.PROGRESSFILE_SUPINFO pfsStruct = (Wimadll.PROGRESSFILE_SUPINFO)Marshal.PtrToStructure(new IntPtr(lpParam), typeof(Wimadll.PROGRESSFILE_SUPINFO));
						// The position is zero only for the first report of a file, so the caption
						// is set once per file.
						if (pfsStruct.dwCurrentPos == 0)
							ProgDisplay.SetText(Action + pfsStruct.lpszFullName + "\nTo: " + pfsStruct.lpszName);
					}
					break;
				default:
					System.Console.WriteLine("Callback Event: " + dwEvent.ToString());
					break;
			}

			// Returning 2 tells the library to stop; it is also stored in iCBResult so the walk
			// stops.
			return (ProgDisplay != null && ProgDisplay.IsAborting) ? 2 : 1;
		}
	}
}
