/*
 * A string-keyed dictionary holds the entries of one image folder; each IsoObject owns one for its
 * children, with Parent set to that object. Add links each entry to the owner, counts files and
 * folders, and adds the entry's Size to the owner. The indexer, ContainsKey and Remove take
 * colon-separated keys. They resolve the first segment here and pass the rest to that entry's
 * child collection. LocateValue does the same walk by long names.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace WinImage
{
	public class IsoObjectCollection : Dictionary<string, IsoObject>
	{
		/// <summary>
		/// The owning folder. It is null for the top-level collection, whose keys are used as given
		/// rather than prefixed.
		/// </summary>
		private IsoObject Parent;
		internal int iFiles;
		internal int iFolders;

		internal IsoObjectCollection(IsoObject ParentObject)
		{
			Parent = ParentObject;
		}

		#region Dictionary Overrides
		public void Add(string Key, IsoObject Item)
		{
			Item.Parent = Parent;
			if (Item.ObjectType == IsoObject.ObjType.otDir)
				iFolders++;
			else
				iFiles++;

			// The Size setter carries the change up through every ancestor, so folders added after
			// their contents pass on their whole total. For example, a 100-byte file added under a
			// folder below root adds 100 to both.
			if (Item.Parent != null)
				Item.Parent.Size += Item.Size;

			base.Add(Key, Item);
		}

		/// <summary>
		/// Child collections are emptied first, so the whole subtree is cleared.
		/// </summary>
		public void Clear()
		{
			foreach (IsoObject isoCurNode in this.Values)
			{
				if (isoCurNode.ObjectType == IsoObject.ObjType.otDir && isoCurNode.Children != null)
					isoCurNode.Children.Clear();
			}

			iFiles = 0;
			iFolders = 0;
			base.Clear();
		}

		/// <summary>
		/// For example, on the top collection "root:D0:F3" checks "root", then asks root's children
		/// for "D0:F3". There the owner's key gives "root:D0", and the last step looks up
		/// "root:D0:F3".
		/// </summary>
		public bool ContainsKey(string Key)
		{
			string[] strParams = Key.Split(':');
			string sSection = (Parent != null ? Parent.Key + ":" : "") + strParams[0];
			if (!base.ContainsKey(sSection))
				return false;

			string sKey = "";

			for (int iCnt = 1; iCnt <= strParams.GetUpperBound(0); iCnt++)
			{
				sKey += strParams[iCnt] + (iCnt < strParams.GetUpperBound(0) ? ":" : "");
			}

			if (sKey.Length == 0)
				return true;

			return base[sSection].Children != null && base[sSection].Children.ContainsKey(sKey);
		}

		public bool ContainsValue(IsoObject Item)
		{
			return ContainsValue(Item.LongName);
		}

		public bool ContainsValue(string Item)
		{
			return (LocateValue(Item) != null);
		}

		new public IEnumerator<IsoObject> GetEnumerator()
		{
			foreach (IsoObject curItem in this.Values)
				yield return curItem;
		}

		public IsoObject LocateValue(string ItemName)
		{
			// For example, "DIR/a.txt" splits into section "DIR" and remainder "a.txt". The
			// section is matched against long names without regard to case.
			ItemName = ItemName.Replace('/', '\\');
			string[] strParams = ItemName.Split('\\');
			string sSection = strParams[0];
			string sKey = "";

			for (int iCnt = 1; iCnt <= strParams.GetUpperBound(0); iCnt++)
			{
				sKey += strParams[iCnt] + (iCnt < strParams.GetUpperBound(0) ? "\\" : "");
			}

			foreach (IsoObject Item in this.Values)
			{
				// The search gives up after the first name that matches, even if the rest of the
				// path is then not found, or the name is a file's.
				if (Item.LongName.ToLower() == sSection.ToLower())
					if (sKey == string.Empty)
						return Item;
					else
						return Item.Children == null ? null : Item.Children.LocateValue(sKey);
			}

			return null;
		}

		public new IsoObject this[string Key]
		{
			get
			{
				string[] strParams = Key.Split(':');
				string sSection = (Parent != null ? Parent.Key + ":" : "") + strParams[0];
				if (!base.ContainsKey(sSection))
					return null;

				string sKey = "";

				for (int iCnt = 1; iCnt <= strParams.GetUpperBound(0); iCnt++)
				{
					sKey += strParams[iCnt] + (iCnt < strParams.GetUpperBound(0) ? ":" : "");
				}

				if (sKey.Length == 0)
					return base[sSection];

				return base[sSection].Children == null ? null : base[sSection].Children[sKey];
			}
		}

		public void Remove(string Key)
		{
			string[] strParams = Key.Split(':');
			string sSection = (Parent != null ? Parent.Key + ":" : "") + strParams[0];
			if (!base.ContainsKey(sSection))
				return;

			string sKey = "";

			for (int iCnt = 1; iCnt <= strParams.GetUpperBound(0); iCnt++)
			{
				sKey += strParams[iCnt] + (iCnt < strParams.GetUpperBound(0) ? ":" : "");
			}

			if (sKey.Length == 0)
			{
				// Undo what Add and the selection added to the counts and the totals above.
				IsoObject Item = base[sSection];
				// Deselecting first makes the Selected setter take this entry off the owner's
				// selected counts and size.
				Item.Selected = false;
				if (Item.ObjectType == IsoObject.ObjType.otDir)
					iFolders--;
				else
					iFiles--;

				if (Item.Parent != null)
					Item.Parent.Size -= Item.Size;

				Item.Parent = null;
				base.Remove(sSection);
				return;
			}

			if (base[sSection].Children != null)
				base[sSection].Children.Remove(sKey);
		}
		#endregion
	}
}
