using System;

namespace WinImage
{
	/// <summary>
	/// Used to define the data structure of the files and folders in the loaded image.
	/// </summary>
	public class IsoObject
	{
		#region Constructors
		/// <summary>
		/// Default constructor.
		/// </summary>
		internal IsoObject()
		{
			// Every object starts as a folder with an empty child list; setting the type to otFile
			// removes it.
			iChildren = new IsoObjectCollection(this);
		}

		/// <summary>
		/// Finalizer; clears the list of children.
		/// </summary>
		~IsoObject()
		{
			if (iChildren != null)
			{
				iChildren.Clear();
				iChildren = null;
			}
		}
		#endregion
		#region Enums
		public enum ObjType { otDir, otFile };
		#endregion
		#region Properties
		/// <summary>
		/// Stores the object's children; null once the object is a file.
		/// </summary>
		IsoObjectCollection iChildren;
		/// <summary>
		/// Provides access to this objects children.  If the object is a File this will return null.
		/// </summary>
		public IsoObjectCollection Children
		{
			get
			{
				if (iObjectType == ObjType.otDir)
					return iChildren;
				return null;
			}
		}

		/// <summary>
		/// Provides the net number of files available at this level.
		/// </summary>
		public int FileCount
		{
			get
			{
				if (iChildren == null)
					return 0;
				return (iChildren.iFiles);
			}
		}

		/// <summary>
		/// Provides the net number of folders available at this level.
		/// </summary>
		public int FolderCount
		{
			get
			{
				if (iChildren == null)
					return 0;
				return (iChildren.iFolders);
			}
		}

		/// <summary>
		/// Stores the key of the object.
		/// </summary>
		string sKey = "";
		/// <summary>
		/// Provides the ID of the specific file being accessed.
		/// </summary>
		public string Key
		{
			get
			{
				return sKey;
			}
			internal set
			{
				sKey = value;
			}
		}

		/// <summary>
		/// Provides access to the long filename.
		/// </summary>
		private string sLongName = "";
		public string LongName
		{
			get
			{
				return sLongName;
			}
			set
			{
				sLongName = value;
				// Only text after a null at index 1 or later is cut; a leading null is left in
				// place.
				if (sLongName.IndexOf('\0') > 0)
					sLongName = sLongName.Substring(0, sLongName.IndexOf('\0'));
			}
		}

		ObjType iObjectType;
		public ObjType ObjectType
		{
			get
			{
				return iObjectType;
			}
			internal set
			{
				iObjectType = value;
				if (iObjectType == ObjType.otFile)
				{
					// Children are discarded when an object becomes a file, so the type must be
					// set before any child is added.
					iChildren.Clear();
					iChildren = null;
					iSelFiles = 0;
					iSelFolders = 0;
				}
				else
				{
					if (iChildren == null)
						iChildren = new IsoObjectCollection(this);
				}
			}
		}

		/// <summary>
		/// Provides access to the object's parent.
		/// </summary>
		IsoObject ioParent;
		public IsoObject Parent
		{
			get
			{
				return ioParent;
			}
			internal set
			{
				ioParent = value;
			}
		}

		/// <summary>
		/// Reads or sets the positon of the entry in the directory.
		/// </summary>
		private uint iPosition;
		public uint Position
		{
			get
			{
				return iPosition;
			}
			internal set
			{
				iPosition = value;
			}
		}

		/// <summary>
		/// Selection state of the object.  Setting this on a folder will select all of the folders children.  Setting it on a file will mark that file for inclusion in the extraction operation.
		/// </summary>
		bool bSelected;
		public bool Selected
		{
			get
			{
				return bSelected;
			}
			set
			{
				// If this object has children, set our selected children to their selected state.
				if (ObjectType == ObjType.otDir)
				{
					// Children are updated first, whether or not this folder's own state changes,
					// so re-ticking a folder also re-ticks its whole subtree.
					foreach (IsoObject isoCurNode in iChildren)
					{
						isoCurNode.Selected = value;
					}
				}

				if (bSelected == value) // no processing is required if we have not changed state.
					return;

				// Track the change in state.
				bSelected = value;

				// Propogate the change to our parent.
				if (ioParent != null)
				{
					// Only the direct parent is adjusted; the parent's setters then forward the
					// same difference up to the root.
					int iOffset = value ? 1 : -1;

					if (ObjectType == ObjType.otDir)
					{
						ioParent.SelectedFolders += iOffset;
					}
					else
					{
						ioParent.SelectedFiles += iOffset;
						// The parent's SelectedSize changes by this file's size, e.g. ticking a
						// 2048-byte file adds 2048 to every folder above it.
						ioParent.SelectedSize += iOffset * lSize;
					}
				}
			}
		}

		/// <summary>
		/// Contains a count of the number of selected files.  Cannot be called externally.
		/// </summary>
		int iSelFiles;
		/// <summary>
		/// Contains a count of the number of selected folders.  Cannot be called externally.
		/// </summary>
		int iSelFolders;
		/// <summary>
		/// Contains the Size, in bytes, of all selected files.  Cannot be called externally.
		/// </summary>
		long lSelSize;
		/// <summary>
		/// Provides a test to see if any children are selected.
		/// </summary>
		internal bool SelectedChildren
		{
			get
			{
				return (iSelFolders + iSelFiles) > 0;
			}
		}
		/// <summary>
		/// Provides access to the number of Selected files, and propogates changes to its parent automatically.
		/// </summary>
		internal int SelectedFiles
		{
			get
			{
				return iSelFiles;
			}
			set
			{
				// Work with differences, not absolute values: e.g. going from 3 to 5 adds 2 to
				// each ancestor.
				int iOffset = value - iSelFiles;
				iSelFiles = value;

				if (ioParent != null)
					ioParent.SelectedFiles += iOffset;
			}
		}
		/// <summary>
		/// Provides access to the number of Selected folders, and propogates changes to its parent automatically.
		/// </summary>
		internal int SelectedFolders
		{
			get
			{
				return iSelFolders;
			}
			set
			{
				int iOffset = value - iSelFolders;
				iSelFolders = value;

				if (ioParent != null)
					ioParent.SelectedFolders += iOffset;
			}
		}
		/// <summary>
		/// Provides access to the total size of the selected files, and propogates changes to its parent automatically.
		/// </summary>
		internal long SelectedSize
		{
			get
			{
				return lSelSize;
			}
			set
			{
				long lOffset = value - lSelSize;
				lSelSize = value;
				if (ioParent != null)
					ioParent.SelectedSize += lOffset;
			}
		}

		/// <summary>
		/// Provides access to the Short (DOS) filename.
		/// </summary>
		private string sShortName = "";
		public string ShortName
		{
			get
			{
				return sShortName;
			}
			set
			{
				sShortName = value;
				if (sShortName.IndexOf('\0') > 0)
					sShortName = sShortName.Substring(0, sShortName.IndexOf('\0'));
			}
		}

		/// <summary>
		/// Provides access to the files size.
		/// </summary>
		private long lSize;
		public long Size
		{
			get
			{
				return lSize;
			}
			internal set
			{
				// Size rolls up the same way, so each folder holds the total size of its subtree.
				long lOffset = value - lSize;
				lSize = value;
				if (ioParent != null)
					ioParent.Size += lOffset;
			}
		}
		#endregion Properties

		#region Internal Methods
		public override bool Equals(Object obj)
		{
			// Type identity is compared by its full name, so subclasses are never treated as
			// equal.
			if (obj == null || obj.GetType().ToString() != "WinImage.IsoObject")
				return false;
			return (obj as IsoObject).Key == this.Key;
		}

		public override int GetHashCode()
		{
			// The hash comes from the Key, as Equals does, so objects that are Equals hash alike.
			return sKey.GetHashCode();
		}
		#endregion
	}
}
