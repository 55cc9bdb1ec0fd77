/*
 * Finds min, max, mean and sample standard deviation of a double-valued frame in two passes over
 * the buffer. The first pass collects the extremes and the sum; the second collects squared
 * deviations from the mean. Results are kept in fields and read back through the properties.
 */
using System;

namespace Valvinex.Imaging
				{

		public class Stats: IImageProcessable
				{

		event RedisplayImageHandler redisplayEvent;
		event ProcessingCompleteHandler completeEvent;
		event Imager.AImager.StatusHandler messageEvent;

		ValvinexImage lastImage;
		ROI lastROI;

		int maxValue;
		int minValue;

		double avg;
		double stdDev;

		public Stats()
				{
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

		public ROI LastROI
				{
				get
						{
						return lastROI;
						}
				}

		public int MaxValue
				{
				get
						{
						return maxValue;
						}
				}

		public int MinValue
				{
				get
						{
						return minValue;
						}
				}

		public double Avg
				{
				get
						{
						return avg;
						}
				}

		public double StdDev
				{
				get
						{
						return stdDev;
						}
				}

		public int InitProcess()
				{
				return 0;
				}

		/// <summary>
		/// Finds min, max, mean and sample standard deviation of the pixels over roi, or over the
		/// whole frame when roi is null. A null image leaves every earlier result unchanged.
		/// </summary>
		unsafe public void ProcessImage(ref ValvinexImage image, ROI roi)
				{
				if(image != null)
						{
						double *ptr = (double*)image.ImageData.ToPointer();

						double sum=0.0;

						lastImage = image;
						lastROI = roi;

						// A null roi is replaced by a full-frame rectangle so both passes share
						// one loop shape. The IsWithin test is still skipped in that case, because
						// it checks the caller's roi.
						ROI iterROI = roi;
						if(roi == null)
								{
								iterROI = new ROI(0, 0, lastImage.Width, LastImage.Height, lastImage.Width, lastImage.Height);
								}

						maxValue =0;
						minValue = 65535;

						double val;

						for(int j = iterROI.YMin; j<iterROI.YMax; j++)
								{
								// Pitch counts pixels, not bytes.
								int p = j * image.Pitch;
								for(int i = iterROI.XMin; i<iterROI.XMax; i++)
										{
										if(roi == null || roi.IsWithin(i,j))
												{
												// A swapped image has its two bytes exchanged in
												// both passes.
												if(image.ByteSwap)
														val = (((int)ptr[i+p] & 0xff) << 8) | (((int)ptr[i+p] & 0xff00)>>8);
												else
														val = ptr[i+p];

												// Min and max are stored truncated to int, e.g. 12.9
												// is kept as 12, while the sum uses the full value.
												if(val > maxValue)
														{
														maxValue = (int)val;
														}

												if(val < minValue)
														{
														minValue = (int)val;
														}


												sum += val;
												}
										}
								}


						// The divisor is the rectangle's area. It matches the number of pixels
						// summed, because the loops stay inside the same rectangle that IsWithin
						// tests. An empty rectangle gives NaN.
						sum /= iterROI.NumPix;

						double error=0.0;

						double v;
						for(int j = iterROI.YMin; j<iterROI.YMax; j++)
								{
								int p = j * image.Pitch;
								for(int i = iterROI.XMin; i<iterROI.XMax; i++)
										{
										if(roi == null || roi.IsWithin(i,j))
												{
												// For example, 0x1234 is read as 0x3412. Only the
												// low 16 bits of the truncated value survive, so
												// 0x12345 reads as 0x4523.
												if(image.ByteSwap)
														v = (((int)ptr[i+p] & 0xff) << 8) | (((int)ptr[i+p] & 0xff00)>>8);
												else
														v = ptr[i+p];

												error += Math.Pow(v - sum,2);
												}
										}
								}



						avg = sum;
						// Divides by n - 1, so pixels at 2 and 4 give about 1.414 here, against 1
						// from Histogram's population formula. A one-pixel region gives NaN.
						stdDev = Math.Sqrt(error / (iterROI.NumPix - 1));

						}
				}
		}
				}
