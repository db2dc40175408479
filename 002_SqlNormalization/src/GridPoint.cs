/*
 * Holds two public, mutable integer fields, X and Y, both starting at zero.
 */
namespace SqlNormalization {
	internal sealed class GridPoint
	{
		public GridPoint()
		{
		}

		public int X;

		public int Y;
	}
}
