/*
 * Tunes an imager's offset and exposure from its own frames, one frame per ProcessImage call,
 * through a small state machine. InitProcess must run first: it sets gain, both colour scales and
 * exposure to 1.0, keeps the current offset or uses 0.5 when it is zero, and enters findOffset.
 * ProcessImage drops the frames that follow each settings change and histograms the rest. It moves
 * the offset until the darkest pixel lands in a target band, then steps exposure up through
 * ExposureInc until the brightest pixel reaches 70% of MaxIntensity or exposure reaches 1.0. On
 * finishing it raises OnProcessComplete, reports "done" through OnStatus and sets the imager's
 * ColorBalNextImage flag.
 */
using System.Timers;

namespace Valvinex.Imaging
				{
		public class AutoAdjust: IImageProcessable
				{
		/// <summary>
		/// Frames to drop after each change sent to the imager; every change path below reloads
		/// skipImg from this value.
		/// </summary>
		const int skipImgConst = 1;
		const double offsetFactor = 0.005;

		const int minSpan = 180;

		event RedisplayImageHandler redisplayEvent;
		event ProcessingCompleteHandler completeEvent;
		event Imager.AImager.StatusHandler messageEvent;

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



		Imager.AImager theImager;
		Histogram histo;
		ExposureInc expInc;

		double lastStdDev;
		double exposure;
		ValvinexImage lastImage;

		int skipImg;
		double offset;
		int lastSpan;

		state currState;

		enum state {findOffset, exposureFwd, tweekExp, done};

		public AutoAdjust(Imager.AImager imgr)
				{
				theImager = imgr;

				histo = new Histogram();
				expInc = new ExposureInc();
				}

		public double Exposure
				{
				get {return exposure;}
				}

		/// <summary>
		/// Scale on the proportional offset step. It shrinks by 0.1 per step with a nonzero
		/// minimum, and once it is at or below 0.5 the next offset step also moves on to
		/// exposureFwd, which bounds the offset search.
		/// </summary>
		double oFact;
		public int InitProcess()
				{
				theImager.Gain = 1.0;

				offset = theImager.Offset;
				// findOffset only adjusts a nonzero offset, so a zero offset here would skip
				// straight to the exposure stage.
				if(offset == 0.0)
						{
						theImager.Offset = offset = 0.5;
						}

				oFact = 1.0;

				theImager.ExposureTime = exposure = 1.0;
				theImager.RedGreenScl = 1.0;
				theImager.BlueGreenScl = 1.0;
				currState = state.findOffset;

				skipImg = skipImgConst;
				lastStdDev = 0.0;

				if(messageEvent != null)
						messageEvent("init");

				return 0;
				}


		public ValvinexImage LastImage
				{
				get	{return lastImage;}
				}

		public double Offset
				{
				get	{return offset;}
				}

		public void ProcessImage(ref ValvinexImage image, ROI roi)
				{
				lastImage = image;

				// lastImage is updated even for dropped frames, so LastImage always returns the
				// newest frame.
				if(skipImg > 0)
						{
						skipImg--;
						return;
						}

				histo.ProcessImage(ref image, null);

				switch(currState)
						{
					case state.findOffset:

						// This check applies only while exposure is still exactly 1.0. A frame
						// whose peak exceeds 95% of MaxIntensity (3890.25 for 4095) drops exposure
						// to 0.0001 and waits for a new frame.
						if(exposure == 1.0 &&
							histo.MaxMonoTableValue > (image.MaxIntensity*0.95))
								{
								theImager.ExposureTime = exposure = 0.0001;
								skipImg = skipImgConst;

								return;
								}

						int minSetting;

						// Target for the darkest pixel is 5000 for frames deeper than 8 bits and
						// 15 otherwise; the accepted band runs from minSetting up to 1.414 times
						// it, e.g. 15 to 21.21.
						if(image.MaxIntensity > 256.0)
						   minSetting = 5000;
						else
							 minSetting = 15;

						if(histo.MinMonoTableValue < minSetting ||
							histo.MinMonoTableValue > minSetting * 1.414)
								{
								if(offset != 0.0)
										{
										// A minimum of 0 means the dark end is clipped, so a fixed
										// 0.1 step is used. Otherwise the step is the error as a
										// fraction of full scale: a minimum of 3000 with
										// MaxIntensity 65535 and oFact 1.0 adds 2000/65535, about
										// 0.031. A minimum above the band makes the step negative.
										if(histo.MinMonoTableValue == 0)
												{
												offset += 0.1;
												}
										else
												{
												offset += (minSetting - histo.MinMonoTableValue) / image.MaxIntensity * oFact;
												}

										if(oFact > 0.5)
												{
												if(histo.MinMonoTableValue != 0)
														oFact -= 0.1;
												}
										else
												{
												currState = state.exposureFwd;
												}

										// Once the offset is clamped to zero, later frames skip
										// this branch and go on to exposureFwd.
										if(offset < 0.0)
												{
												offset = 0.0;
												}

										theImager.Offset = offset;
										theImager.ExposureTime = exposure;

										skipImg = skipImgConst;

										if(messageEvent != null)
												messageEvent("Adj offset:" + offset.ToString("F3"));

										// The state stays findOffset unless it was changed above,
										// so the next measured frame is checked against the band
										// again.
										break;
										}
								}

						currState = state.exposureFwd;
						break;

					case state.exposureFwd:
						if(histo.MaxMonoTableValue < (image.MaxIntensity*0.7) &&
							exposure < 1.0)
								{
								exposure = expInc.incExp(exposure);
								theImager.ExposureTime = exposure;

								skipImg = skipImgConst;

								if(messageEvent != null)
										messageEvent("Adj exposure:" + exposure.ToString("F4"));
								lastStdDev = histo.StdDev;
								}
						else
								{
								skipImg = skipImgConst;

								lastSpan = 0;

								if(completeEvent != null)
										completeEvent(this, null);

								if(messageEvent != null)
										messageEvent("done");

								// done is terminal: later frames only report "done state" until
								// InitProcess restarts the search.
								currState = state.done;
								theImager.ColorBalNextImage = true;
								}
						break;

					case state.done:
						if(messageEvent != null)
								messageEvent("done state");

						break;

					default:
						break;
						}
				}
		}
				}
