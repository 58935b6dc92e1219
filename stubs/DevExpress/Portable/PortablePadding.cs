// Stand-in for DevExpress (no registry serves it): the padding of a rich edit view, in pixels.
namespace DevExpress.Portable
{
	public struct PortablePadding
	{
		public PortablePadding(int left, int top, int right, int bottom)
		{
			Left = left;
			Top = top;
			Right = right;
			Bottom = bottom;
		}

		public int Left { get; }
		public int Top { get; }
		public int Right { get; }
		public int Bottom { get; }
	}
}
