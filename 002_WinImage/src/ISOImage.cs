using System;
using System.Windows.Forms;
using System.IO;
using System.Text;
using WinImageSample;
using ProgressDialog;
using System.Runtime.InteropServices;

namespace WinImage
{
	/// <summary>
	/// Provides the functionality to manipulate an ISO Image.
	/// </summary>
	public class ISOImage : IDisposable
	{
		/// <summary>
		/// Provides access to information about the last error encountered.
		/// </summary>
		private WinImageError wiError = new WinImageError();
		/// <summary>
		/// Contains the list of Files in the image.
		/// </summary>
		IsoObjectCollection FileCol = new IsoObjectCollection(null);
		/// <summary>
		/// Stores the Windows Image Handle of the loaded image. 
		/// </summary>
		private IntPtr iImgHandle = IntPtr.Zero;
		/// <summary>
		/// Counts the files read from the image. 
		/// </summary>
		private int iFileID;
		/// <summary>
		/// Counts the folders read from the image. 
		/// </summary>
		private int iFolderID;
		/// <summary>
		/// Stores the Name of the loaded image file. 
		/// </summary>
		private string sFileName = "";
		/// <summary>
		/// Stores the Path of the loaded image file. 
		/// </summary>
		private string sFilePath = "";
		/// <summary>
		/// The root of the image's file tree.
		/// </summary>
		private IsoObject Root;

		/// <summary>
		/// Initialises an instance of ISOImage.
		/// </summary>
		/// <param name="ImageName">The Full Name of the Image to Be loaded.</param>
		public ISOImage(string ImageName)
		{
			// A missing image leaves the handle at zero and Root null, so only LastError is
			// usable; ExtractFiles then fails on the handle check, but the Selected and Total size
			// properties would throw.
			if (!File.Exists(ImageName))
			{
				wiError.ErrorCause = "Specified Image Does Not Exist Or Is Not Accessible.\n" + ImageName;
				wiError.ErrorSource = "Load ISOImage";
				wiError.ErrorType = WinImageError.EType.InvalidData;
				return;
			}

			sFileName = Path.GetFileName(ImageName);
			sFilePath = Path.GetDirectoryName(ImageName);

			// The handle is not checked here; if GetCurDir then fails, Root stays null while the
			// handle is still released by Dispose.
			iImgHandle = Wimadll.CreateCDIsoIma(ImageName);

			// Capacity 256, matching the buffer size passed to GetCurDir.
			StringBuilder Name = new StringBuilder(256, 256);
			if (Wimadll.GetCurDir(iImgHandle, Name, 256))
			{
				IsoObject isoRoot = new IsoObject();
				isoRoot.ShortName = Name.ToString();
				isoRoot.LongName = Name.ToString();
				isoRoot.ObjectType = IsoObject.ObjType.otDir;
				isoRoot.Key = "root";
				// The root is added with a null-parent collection, so its Parent stays null and
				// selection totals stop at the root.
				FileCol.Add(isoRoot.Key, isoRoot);

				Root = FileCol["root"];
				// The "root" key prefixes every child key, e.g. "root:F0" or "root:D0:F3".
				ReadFileList(Root, "root");
			}
		}

		/// <summary>
		/// Displays the contents of the image in a tree view.
		/// </summary>
		/// <param name="DisplayTree"></param>
		public void DisplayImage(TreeView DisplayTree)
		{
			DisplayTree.Nodes.Clear();

			// The top tree node takes the image file name rather than the root folder name read
			// from the image.
			ThreeStateTreeNode tsParent = new ThreeStateTreeNode(ImageFileName);
			tsParent.Name = "root";

			DisplayTree.Nodes.Add(tsParent);
			DisplayImageNodes(tsParent, ImageRoot);
			tsParent.Expand();
		}

		/// <summary>
		/// Performs the clean-up code, which includes releasing the loaded image.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Performs the actual extraction to the image directory.
		/// </summary>
		public bool ExtractFiles()
		{
			return ExtractFiles(sFilePath);
		}

		/// <summary>
		/// Performs the actual extraction.
		/// </summary>
		public bool ExtractFiles(string Destination)
		{
			if (iImgHandle == System.IntPtr.Zero || Root == null)
			{
				wiError.ErrorCause = "No Image Loaded For File Extraction.";
				wiError.ErrorSource = "ExtractFiles";
				wiError.ErrorType = WinImageError.EType.InvalidOperation;
				return false;
			}

			// Counts come from the root's running totals kept by IsoObject.Selected, not from a
			// fresh walk of the tree.
			if (SelectedFiles == 0 && SelectedFolders == 0)
			{
				wiError.ErrorCause = "No Files Or Folders Selected For Extraction.";
				wiError.ErrorSource = "ExtractFiles";
				wiError.ErrorType = WinImageError.EType.InvalidOperation;
				return false;
			}

			// Relative destinations resolve against the image's folder, not the process's current
			// directory.
			if (!Path.IsPathRooted(Destination))
				Destination = Path.Combine(sFilePath, Destination);

			// GetFreeSpace returns 0 when the query fails, so any non-empty selection is then
			// refused as too large.
			if (Root.SelectedSize > WinImageHelpers.GetFreeSpace(Destination))
			{
				wiError.ErrorCause = "Insufficient Space For Extracted Files.";
				wiError.ErrorSource = "ExtractFiles";
				wiError.ErrorType = WinImageError.EType.InvalidOperation;
				return false;
			}

			if (!Directory.Exists(Destination))
				Directory.CreateDirectory(Destination);

			string strPrompt;
			BulkWorker bwThreadWorker = new BulkWorker(iImgHandle);
			bwThreadWorker.Destination = Destination;
			// The check covers only the selected files; an unselected file that exists is left
			// alone and does not trigger the overwrite policy.
			if (CheckExistance(Destination, Root))
			{
				switch (Overwrite)
				{
					case OverwriteType.YES:
						// No Action required.
						break;
					case OverwriteType.PROMPT:
						// A prompt needs a visible message box, which Silent forbids, so this
						// combination fails rather than guessing an answer.
						if (Silent)
						{
							wiError.ErrorCause = "Prompting For Overwrite Is Not Allowed When The 'Silent' Property Is Set To True.";
							wiError.ErrorSource = "ExtractFiles";
							wiError.ErrorType = WinImageError.EType.InvalidOperation;
							return false;
						}
						strPrompt = "One Or More Of The Files Selected For Extraction Already Exist In The Destination Directory.\n" +
									"Are You Sure You Wish To Overwrite These Files?";
						if (MessageBox.Show(strPrompt, "Overwrite Files", MessageBoxButtons.YesNo) == DialogResult.No)
						{
							wiError.ErrorCause = "One Or More Files Already Exist In The Destination Directory.";
							wiError.ErrorSource = "ExtractFiles";
							wiError.ErrorType = WinImageError.EType.InvalidOperation;
							return false;
						}
						break;
					case OverwriteType.NO:
					// Any unrecognised policy value is treated as NO.
					default:
						wiError.ErrorCause = "One Or More Files Already Exist In The Destination Directory.";
						wiError.ErrorSource = "ExtractFiles";
						wiError.ErrorType = WinImageError.EType.InvalidOperation;
						return false;
				}
			}

			bwThreadWorker.Root = Root;

			try
			{
				if (!Silent)
				{
					// The worker runs on a second thread while ShowDialog blocks this one; the
					// dialog is expected to close when the worker calls End.
					TwoStageProgressWindow frmProgress = new TwoStageProgressWindow();
					bwThreadWorker.ProgDisplay = frmProgress;
					System.Threading.Thread dThread = new System.Threading.Thread(bwThreadWorker.ExtractFiles);
					dThread.Start();
					frmProgress.ShowDialog();

					frmProgress = null;
					dThread = null;
				}
				else
				{
					// In silent mode ProgDisplay stays null, so the worker never asks to abort and
					// runs to completion on this thread.
					bwThreadWorker.ExtractFiles();
				}
			}
			catch (InvalidDataException ex)
			{
				wiError.ErrorCause = ex.Message;
				wiError.ErrorSource = "ExtractFiles";
				wiError.ErrorType = WinImageError.EType.InvalidData;
				return false;
			}
			catch (InvalidOperationException ex)
			{
				wiError.ErrorCause = ex.Message;
				wiError.ErrorSource = "ExtractFiles";
				wiError.ErrorType = WinImageError.EType.InvalidOperation;
				return false;
			}
			catch (Exception ex)
			{
				wiError.ErrorCause = ex.Message;
				wiError.ErrorSource = "ExtractFiles";
				wiError.ErrorType = WinImageError.EType.Other;
				return false;
			}

			// Exceptions thrown on the worker thread never reach the catch blocks above; the
			// worker records them in its own LastError, which is copied here.
			bool bRes = bwThreadWorker.Success;
			if (!bRes)
			{
				wiError.ErrorCause = bwThreadWorker.LastError.ErrorCause;
				wiError.ErrorSource = "ExtractFiles";
				wiError.ErrorType = bwThreadWorker.LastError.ErrorType;
			}

			bwThreadWorker = null;
			return bRes;
		}

		/// <summary>
		/// Destructor.
		/// Performs clean-up of the Windows Image File if this wasn't done in dispose.
		/// </summary>
		~ISOImage()
		{
			// This calls the public Dispose, so the finalizer also runs the managed clean-up with
			// disposing true.
			Dispose();
		}

		/// <summary>
		/// Checks if any files selected for extraction already exist in the output directory.
		/// </summary>
		/// <param name="DestinationPath">Destination Folder</param>
		/// <param name="isoCurRoot">Object representing the current folder</param>
		private bool CheckExistance(string DestinationPath, IsoObject isoCurRoot)
		{
			bool bRes = false;
			string sDestFile;
			foreach (IsoObject isoCurNode in isoCurRoot.Children)
			{
				sDestFile = Path.Combine(DestinationPath, isoCurNode.LongName);
				if (isoCurNode.ObjectType == IsoObject.ObjType.otDir)
					bRes = bRes || CheckExistance(sDestFile, isoCurNode);
				else
					bRes = bRes || (isoCurNode.Selected && File.Exists(sDestFile));
				// The walk stops at the first existing file found.
				if (bRes)
					break;
			}

			return bRes;
		}

		private void DisplayImageNodes(ThreeStateTreeNode DisplayRoot, IsoObject ImageRoot)
		{
			ThreeStateTreeNode tsMyNode;
			foreach (IsoObject isoCurNode in ImageRoot.Children)
			{
				tsMyNode = new ThreeStateTreeNode(isoCurNode.LongName);
				tsMyNode.Name = isoCurNode.Key;
				DisplayRoot.Nodes.Add(tsMyNode);
				if (isoCurNode.ObjectType == IsoObject.ObjType.otDir)
					DisplayImageNodes(tsMyNode, isoCurNode);
			}
		}

		/// <summary>
		/// If disposing is true cleans up the objects in use, otherwise, just its own resources.
		/// </summary>
		/// <param name="disposing">True If we are disposing rather than being destroyed by the GC.</param>
		protected virtual void Dispose(bool disposing)
		{
			// Zeroing the handle after release makes repeated Dispose calls harmless.
			if (iImgHandle != System.IntPtr.Zero)
			{
				Wimadll.DeleteIma(iImgHandle);
				iImgHandle = IntPtr.Zero;
			}

			if (FileCol.Count > 0)
				FileCol.Clear();

			iFileID = 0;
			iFolderID = 0;

			Root = null;
		}

		/// <summary>
		/// The Windows Image Library needs to switch to the correct directory before querying for files. This could result in a structure that looks like ..\s4xg39.bin\img\img01.bin which would be the wrong image file after the
		/// query if done by the object that needs the image file.  Add to this that more than one object may need the information and you can see why this is not the best of methods but we need to use it as the Windows Image Library
		/// does not provide any other method to perform the query.  Create now sets us up for success in querying and from here on the information the program needs can be accessed directly rather than asking for it. This should help
		/// with resource usage and increase the overall speed of the program.
		/// </summary>
		private void ReadFileList(IsoObject isoCurRoot, string sParentID)
		{
			// The count covers the folder that the library currently has open, so the caller must
			// have changed into that folder first.
			long lNumFiles = Wimadll.GetNbEntryCurDir(iImgHandle);
			Wimadll.DIRINFO[] dirInfo = new Wimadll.DIRINFO[lNumFiles];
			IsoObject isoCurNode;

			// The flag bits are passed through to the library unchanged.
			if (!Wimadll.GetDirInfo(iImgHandle, dirInfo, 64 | 8 | 1))
				return;

			for (int iCnt = 0; iCnt < lNumFiles; iCnt++)
			{
				isoCurNode = new IsoObject();
				isoCurNode.LongName = new string(dirInfo[iCnt].longname).Trim('\0');
				isoCurNode.ShortName = new string(dirInfo[iCnt].szCompactName).Trim('\0');
				// The "." and ".." entries are skipped; they are never counted or added.
				if (isoCurNode.ShortName == ".." || isoCurNode.ShortName == ".")
					continue;

				isoCurNode.Position = dirInfo[iCnt].uiPosInDir;

				if (!dirInfo[iCnt].fIsSubDir)
				{
					isoCurNode.ObjectType = IsoObject.ObjType.otFile;
					// iFileID and iFolderID are shared across the whole image, so keys stay unique
					// even between sibling folders, e.g. "root:D0:F5".
					isoCurNode.Key = sParentID + ":F" + iFileID.ToString();
					isoCurNode.Size = dirInfo[iCnt].dwSize;
					iFileID++;
				}
				else
				{
					isoCurNode.ObjectType = IsoObject.ObjType.otDir;
					isoCurNode.Key = sParentID + ":D" + iFolderID.ToString();
					iFolderID++;
					// The library moves into the subfolder so the recursive call reads it; ChDir
					// with 51 is then called to step back before the next sibling is read.
					Wimadll.ChszDir(iImgHandle, isoCurNode.ShortName);
					ReadFileList(isoCurNode, isoCurNode.Key);
					Wimadll.ChDir(iImgHandle, 51);
				}
				// The node is added only after any recursion, so a folder's Size already includes
				// its subtree and Add rolls that total up to the parent.
				isoCurRoot.Children.Add(isoCurNode.Key, isoCurNode);
			}
			return;
		}

		#region Public Members
		#region Enums
		/// <summary>
		/// How ExtractFiles treats files that already exist in the destination.
		/// </summary>
		public enum OverwriteType { YES, PROMPT, NO }
		#endregion
		#region Properties
		/// <summary>
		/// Provides access to the list of files in the image.
		/// </summary>
		public IsoObjectCollection Files
		{
			get
			{
				return FileCol;
			}
		}

		/// <summary>
		///Provides readonly access to the base filename of the image.
		/// </summary>
		public string ImageFileName
		{
			get
			{
				return sFileName;
			}
		}

		/// <summary>
		///Provides readonly access to the path of the loaded image file.
		/// </summary>
		public string ImageFilePath
		{
			get
			{
				return sFilePath;
			}
		}

		public IsoObject ImageRoot
		{
			get
			{
				return Root;
			}
		}

		/// <summary>
		/// Allows access to the image label.
		/// </summary>
		public string Label
		{
			get
			{
				if (iImgHandle != System.IntPtr.Zero)
				{
					StringBuilder Name = new StringBuilder(32, 255);
					Wimadll.GetLabel(iImgHandle, Name);
					return Name.ToString().Trim();
				}
				else
				{
					return "";
				}
			}
			set
			{
				// Unlike the getter, this passes the handle through even when it is zero.
				Wimadll.SetLabel(iImgHandle, value);
			}
		}

		/// <summary>
		/// Provides read access to information regarding the last error encountered.
		/// </summary>
		public WinImageError LastError
		{
			get
			{
				return wiError;
			}
		}

		/// <summary>
		/// Allows control over how the component reacts to attempts to overwrite files during extraction.
		/// </summary>
		public OverwriteType Overwrite;

		/// <summary>
		/// When true, the extraction runs without a progress window or prompts.
		/// </summary>
		public bool Silent;
		
		/// <summary>
		/// Provides the number of selected Files.
		/// </summary>
		public int SelectedFiles
		{
			get
			{
				return (Root.SelectedFiles);
			}
		}

		/// <summary>
		/// Provides the number of selected folders.
		/// </summary>
		public int SelectedFolders
		{
			get
			{
				return (Root.SelectedFolders);
			}
		}

		/// <summary>
		/// Provides the total size of all selected files.
		/// </summary>
		public long SelectedSize
		{
			get
			{
				return (Root.SelectedSize);
			}
		}

		/// <summary>
		/// Provides the number of Files.
		/// </summary>
		public int TotalFiles
		{
			get
			{
				// These counters are the running key counters from ReadFileList, so they hold
				// totals for the whole image.
				return (iFileID);
			}
		}

		/// <summary>
		/// Provides the number of folders.
		/// </summary>
		public int TotalFolders
		{
			get
			{
				return (iFolderID);
			}
		}

		/// <summary>
		/// Provides the total size of all files.
		/// </summary>
		public long TotalSize
		{
			get
			{
				return (Root.Size);
			}
		}
		#endregion
		#endregion
	}
}
