/*
 * Describes an axis-aligned pixel rectangle as min, max and size on each axis, with HighestX and
 * HighestY as the upper limits used when clamping. Setting a Min moves the box and keeps its size,
 * while setting a Max or Size resizes it and keeps the Min. The constructor and MoveTo keep the
 * box within 0 and the limits.
 */
using System;

namespace Valvinex.Imaging
				{
		public class ROI
				{
		public int HighestX;
		int xMin;
		int xMax;
		int xSize;

		public int HighestY;

		int yMin;
		int yMax;
		int ySize;

		public ROI()
				{
				}

		/// <summary>
		/// Corners are clamped: (-5, 10, 700, 300) with limits 640 and 480 gives X from 0 to 640
		/// and Y from 10 to 300, with sizes 640 and 290.
		/// </summary>
		public ROI(int x1, int y1, int x2, int y2, int hX, int hY)
				{
				HighestX = hX;
				HighestY = hY;

				xMin = (x1 > 0 ? x1 : 0);
				yMin = (y1 > 0 ? y1 : 0);

				xMax = (x2 < HighestX ? x2 : HighestX);
				yMax = (y2 < HighestY ? y2 : HighestY);

				xSize = xMax - xMin;
				ySize = yMax - yMin;
				}

		public int NumPix
				{
				get
						{
						return xSize * ySize;
						}
				}

		public double Diag
				{
				get
						{
						return Math.Sqrt(Math.Pow(xSize,2) + Math.Pow(ySize,2));
						}
				}

		public int XMin
				{
				get
						{
						return xMin;
						}
				set
						{
						xMin = value;
						xMax = xMin + xSize;
						}
				}


		public int XMax
				{
				get
						{
						return xMax;
						}
				set
						{
						xMax = value;
						xSize = xMax - xMin;
						}
				}

		public int XSize
				{
				get
						{
						return xSize;
						}
				set
						{
						xMax = xMin + value;
						xSize = value;
						}
				}

		public int YMin
				{
				get
						{
						return yMin;
						}
				set
						{
						yMin = value;
						yMax = yMin + ySize;
						}
				}


		public int YMax
				{
				get
						{
						return yMax;
						}
				set
						{
						yMax = value;
						ySize = yMax - yMin;
						}
				}

		public int YSize
				{
				get
						{
						return ySize;
						}
				set
						{
						yMax = yMin + value;
						ySize = value;
						}
				}

		/// <summary>
		/// Centres the box on the point, then slides it back inside the limits. For example, width
		/// 100, HighestX 640 and x 620 give 570 to 670, which is shifted to 540 to 640.
		/// </summary>
		public void MoveTo(int x, int y)
				{
				this.xMin = x - xSize / 2;
				if(xMin < 0)
						{
						xMax += -xMin;
						xMin = 0;
						}


				this.yMin = y - ySize / 2;
				if(yMin < 0)
						{
						yMax += -yMin;
						yMin = 0;
						}

				this.xMax = xMin + xSize;
				if(xMax > HighestX)
						{
						xMin -= (xMax - HighestX);
						xMax = HighestX;
						}

				this.yMax = yMin + ySize;
				if(yMax > HighestY)
						{
						yMin -= (yMax - HighestY);
						yMax = HighestY;
						}
				}

		/// <summary>
		/// Both ends are inclusive, so a box from 0 to 10 accepts 11 columns while XSize is 10.
		/// </summary>
		public bool IsWithin(int x, int y)
				{
				if((x >= xMin && x <= xMax) &&
					(y >= yMin && y <= yMax))
						return true;
				else
						return false;
				}

		public override String ToString()
				{
				return(String.Format("XY({0},{1})({2},{3})",xMin,yMin,xMax,yMax));
				}

		/// <summary>
		/// Uses integer division: xMin 10 and xSize 5 give 12.
		/// </summary>
		public int XCent
				{
				get
						{
						return xMin + xSize / 2;
						}
				}

		public int YCent
				{
				get
						{
						return yMin + ySize / 2;
						}
				}

		}
				}
