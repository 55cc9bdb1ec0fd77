/*
 * Counts how many pixels of a double-valued monochrome frame fall on each integer level from 0 to
 * MaxIntensity, over the whole frame or an ROI. It also records the lowest and highest levels seen
 * and the tallest bin. ProcessImage must run before the table-based members are read, because it
 * creates the table. Mean and standard deviation are worked out from the table on the first read
 * of Avg or StdDev after each ProcessImage and cached until the next one.
 */
using System;

namespace Valvinex.Imaging
				{

		public class Histogram: IImageProcessable
				{
		event RedisplayImageHandler redisplayEvent;
		event ProcessingCompleteHandler completeEvent;
		event Imager.AImager.StatusHandler messageEvent;

		ValvinexImage lastImage;
		int maxSlotValue;
		/// <summary>
		/// The index is the pixel level. The array is kept across frames while MaxIntensity is
		/// unchanged, and is zeroed instead of reallocated.
		/// </summary>
		int[] monoTable;

		int maxMonoTableValue;
		int minMonoTableValue;

		ROI lastRoi;

		bool stdDevDone;
		double stdDev;

		double avg;

		public Histogram()
				{
				stdDevDone = false;
				}


		public event RedisplayImageHandler OnRedisplay
				{
				add
						{
						redisplayEvent += value;
						}
				remove
						{
						redisplayEvent -= value;
						}
				}

		public event ProcessingCompleteHandler OnProcessComplete
				{
				add
						{
						completeEvent += value;
						}
				remove
						{
						completeEvent -= value;
						}
				}

		public event Imager.AImager.StatusHandler OnStatus
				{
				add
						{
						messageEvent += value;
						}
				remove
						{
						messageEvent -= value;
						}
				}


		public ValvinexImage LastImage
				{
				get
						{
						return lastImage;
						}
				}

		public int MaxSlotValue
				{
				get
						{
						return maxSlotValue;
						}
				}


		public int [] MonoTable
				{
				get
						{
						return monoTable;
						}
				}

		public int MaxMonoTableValue
				{
				get
						{
						return maxMonoTableValue;
						}
				}

		public int MinMonoTableValue
				{
				get
						{
						return minMonoTableValue;
						}
				}


		public ROI LastRoi
				{
				get
						{
						return lastRoi;
						}
				}

		public int InitProcess()
				{
				return 0;
				}

		public double StdDev
				{
				get
						{
						if(stdDevDone)
						   return stdDev;
						else
								{
								CalStdDev();
								return stdDev;
								}
						}
				}

		public double Avg
				{
				get
						{
						if(stdDevDone)
						   return avg;
						else
								{
								CalStdDev();
								return avg;
								}
						}
				}

		/// <summary>
		/// Sums log10 of every nonempty bin, e.g. bins holding 10 and 100 pixels give 1 + 2 = 3.
		/// </summary>
		public double area()
				{
				double r=0.0;
				for(int i=0; i<monoTable.Length; i++)
						{
						if(monoTable[i] != 0)
								{
								r += Math.Log10(monoTable[i]);
								}
						}

				return r;
				}

		/// <summary>
		/// Computes population statistics of the level: the mean is the count-weighted bin index,
		/// and the variance divides by the pixel count. One pixel at 2 and one at 4 give mean 3 and
		/// deviation 1. With no pixels counted, both come out NaN.
		/// </summary>
		void CalStdDev()
				{
				int slotCnt = 0;


				avg = 0;
				for(int i=0; i<monoTable.Length; i++)
						{
						if(monoTable[i] != 0)
								{
								avg += monoTable[i]*i;
								slotCnt += monoTable[i];
								}
						}

				avg /= slotCnt;

				stdDev=0.0;
				slotCnt = 0;
				for(int i=0; i<monoTable.Length; i++)
						{
						if(monoTable[i] != 0)
								{
								for(int j=0; j<monoTable[i]; j++)
										{
										stdDev += Math.Pow(i-avg,2);
										slotCnt++;
										}
								}
						}

				stdDev = Math.Sqrt(stdDev/slotCnt);

				stdDevDone = true;
				}


		unsafe public void ProcessImage(ref ValvinexImage image, ROI roi)
				{
		  double* ptr = (double*)image.ImageData.ToPointer();

				lastImage = image;
				lastRoi = roi;

				if(monoTable == null ||
					 monoTable.GetLength(0) != (image.MaxIntensity + 1))
						{
						monoTable = new int[(int)image.MaxIntensity+1];
						}
				else
						{
						for(int i=0; i<monoTable.GetLength(0); i++)
								{
								monoTable[i] = 0;
								}
						}

				maxMonoTableValue = 0;
				// If no pixel is counted, the minimum stays 65535 and the maximum stays 0.
				minMonoTableValue = 65535;

				uint val;
				double sVal;

				int sJ = (roi == null ? 0 : roi.YMin);
				int sI;

				int rowOffset;
				// Rows run from YMin up to but not including YMax. Pitch is used as a count of
				// pixels per row, since ptr indexes doubles.
				while( sJ < (roi == null ? image.Height : roi.YMax))
						{
						rowOffset = sJ * image.Pitch;
					  sI = (roi == null ? 0 : roi.XMin);
						while(  sI < (roi == null ? image.Width : roi.XMax))
								{
								if(roi == null || roi.IsWithin(sI,sJ))
										{
										sVal = ptr[sI+rowOffset];
										// Values at or below zero count as level 0 and others are
										// truncated, so 12.7 lands in bin 12; levels above
										// MaxIntensity are skipped entirely.
										if(sVal > 0.0)
												val = (UInt32)sVal;
										else
												val = 0;

										if(val <= image.MaxIntensity)
												{
												monoTable[val]++;

												if(val > maxMonoTableValue)
														{
														maxMonoTableValue = (int)val;
														}

												if(val < minMonoTableValue)
														{
														minMonoTableValue = (int)val;
														}

												}
										}

								sI++;
								}

						sJ++;
						}

				maxSlotValue=0;
				for(int j=0; j<monoTable.GetLength(0); j++)
						{
						if(monoTable[j] > maxSlotValue)
								{
								maxSlotValue = monoTable[j];
								}
						}

				// Invalidates the cached mean and deviation so the next read recomputes them from
				// this frame.
				stdDevDone = false;
				}

		}

				}
