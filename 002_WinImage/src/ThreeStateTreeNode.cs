using System.Windows.Forms;

namespace WinImageSample
{
	/// <summary>
	/// The tree node that ISOImage.DisplayImage creates for the image and each of its entries.
	/// </summary>
	public class ThreeStateTreeNode : TreeNode
	{
		public ThreeStateTreeNode(string text) : base(text)
		{
		}
	}
}
