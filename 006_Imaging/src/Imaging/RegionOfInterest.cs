/*
 * Stretches an image's contrast using a four-cornered region of interest. The corners are sorted
 * by quadrant around their average point to find top, left, right and bottom corners. Each pixel
 * row between the top and bottom corner is then scanned between the two edge lines to build a
 * histogram of HSL lightness. The darkest and brightest lightness found become a contrast factor
 * and shift. Every pixel of the whole bitmap is then turned into hue, saturation and lightness,
 * its lightness is remapped, and it is written back as RGB into the locked bitmap bits.
 */
using System;
using System.Drawing;
using Microsoft.VisualBasic;
namespace Imaging.Imaging
{

	public class RegionOfInterest
	{
		private Point _point1;
		private Point _point2;
		private Point _point3;
		private Point _point4;

		public RegionOfInterest(Point point1, Point point2, Point point3, Point point4)
		{
			_point1 = point1;
			_point2 = point2;
			_point3 = point3;
			_point4 = point4;
		}

		public Point Point1 {
			get {
				return new Point(_point1.X, _point1.Y);
			}
		}

		public Point Point2 {
			get {
				return new Point(_point2.X, _point2.Y);
			}
		}

		public Point Point3 {
			get {
				return new Point(_point3.X, _point3.Y);
			}
		}

		public Point Point4 {
			get {
				return new Point(_point4.X, _point4.Y);
			}
		}

		public bool ApplyContrastToImageUsingROI(ref Bitmap bm, System.Guid ImageID)
		{
			// The method returns false after a complete pass. An exception whose message mentions
			// array bounds also returns false, and any other exception returns true.
			bool functionReturnValue = false;
			Point topPoint = default(Point);
			Point leftPoint = default(Point);
			Point rightPoint = default(Point);
			Point bottomPoint = default(Point);
			System.Drawing.Imaging.BitmapData bd = null;

			try {
				if (bm == null)
				{
					return false;
				}
				if (bm.Width < 1 | bm.Height < 1)
				{
					return false;
				}

				Rectangle r1 = new Rectangle(0, 0, bm.Width, bm.Height);
				bd = bm.LockBits(r1, System.Drawing.Imaging.ImageLockMode.ReadWrite, bm.PixelFormat);
				IntPtr ptr = bd.Scan0;
				// The buffer covers stride × height bytes, so it includes any padding at the end
				// of each row.
				int bytes = (int)System.Math.Round(bd.Stride * (bm.Height * 1.0));
				byte[] rgbValues = new byte[bytes];
				int[] Hist = new int[256];

				//find center of the region of interest
				Point ROICenter = new Point((int)System.Math.Round((_point1.X + _point2.X + _point3.X + _point4.X) / 4.0), (int)System.Math.Round((_point1.Y + _point2.Y + _point3.Y + _point4.Y) / 4.0));
				int count1 = 0;
				int count2 = 0;
				int count3 = 0;
				int count4 = 0;
				//Q1
				System.Collections.ArrayList ItsTopRight = new System.Collections.ArrayList();
				//Q2
				System.Collections.ArrayList ItsTopLeft = new System.Collections.ArrayList();
				//Q4
				System.Collections.ArrayList ItsBottomRight = new System.Collections.ArrayList();
				//Q3
				System.Collections.ArrayList ItsBottomLeft = new System.Collections.ArrayList();

				// A point sorts into a list only when both its X and Y differ from the centre. A
				// point lying on either centre axis counts in none of the four lists.
				if (_point1.X > ROICenter.X & _point1.Y > ROICenter.Y)
				{
					count1 = count1 + 1;
					ItsTopRight.Add(_point1);
				}//found topright direction
				if (_point1.X < ROICenter.X & _point1.Y > ROICenter.Y)
				{
					count2 = count2 + 1;
					ItsTopLeft.Add(_point1);
				}//found topleft direction
				if (_point1.X < ROICenter.X & _point1.Y < ROICenter.Y)
				{
					count3 = count3 + 1;
					ItsBottomLeft.Add(_point1);
				}//found bottom left direction
				if (_point1.X > ROICenter.X & _point1.Y < ROICenter.Y)
				{
					count4 = count4 + 1;
					ItsBottomRight.Add(_point1);
				}//found bottom right direction
				if (_point2.X > ROICenter.X & _point2.Y > ROICenter.Y)
				{
					count1 = count1 + 1;
					ItsTopRight.Add(_point2);
				}//found topright direction
				if (_point2.X < ROICenter.X & _point2.Y > ROICenter.Y)
				{
					count2 = count2 + 1;
					ItsTopLeft.Add(_point2);
				}//found topleft direction
				if (_point2.X < ROICenter.X & _point2.Y < ROICenter.Y)
				{
					count3 = count3 + 1;
					ItsBottomLeft.Add(_point2);
				}//found bottom left direction
				if (_point2.X > ROICenter.X & _point2.Y < ROICenter.Y)
				{
					count4 = count4 + 1;
					ItsBottomRight.Add(_point2);
				}//found bottom right direction
				if (_point3.X > ROICenter.X & _point3.Y > ROICenter.Y)
				{
					count1 = count1 + 1;
					ItsTopRight.Add(_point3);
				}//found topright direction
				if (_point3.X < ROICenter.X & _point3.Y > ROICenter.Y)
				{
					count2 = count2 + 1;
					ItsTopLeft.Add(_point3);
				}//found topleft direction
				if (_point3.X < ROICenter.X & _point3.Y < ROICenter.Y)
				{
					count3 = count3 + 1;
					ItsBottomLeft.Add(_point3);
				}//found bottom left direction
				if (_point3.X > ROICenter.X & _point3.Y < ROICenter.Y)
				{
					count4 = count4 + 1;
					ItsBottomRight.Add(_point3);
				}//found bottom right direction
				if (_point4.X > ROICenter.X & _point4.Y > ROICenter.Y)
				{
					count1 = count1 + 1;
					ItsTopRight.Add(_point4);
				}//found topright direction
				if (_point4.X < ROICenter.X & _point4.Y > ROICenter.Y)
				{
					count2 = count2 + 1;
					ItsTopLeft.Add(_point4);
				}//found topleft direction
				if (_point4.X < ROICenter.X & _point4.Y < ROICenter.Y)
				{
					count3 = count3 + 1;
					ItsBottomLeft.Add(_point4);
				}//found bottom left direction
				if (_point4.X > ROICenter.X & _point4.Y < ROICenter.Y)
				{
					count4 = count4 + 1;
					ItsBottomRight.Add(_point4);
				}//found bottom right direction

				//find the corners of the region of interest
				if (count4 == 1 & count3 == 1 & count2 == 1 & count1 == 1)
				{
					//the region of interest draws a diamond
					topPoint = (Point)ItsBottomRight[0];
					leftPoint = (Point)ItsBottomLeft[0];
					rightPoint = (Point)ItsTopRight[0];
					bottomPoint = (Point)ItsTopLeft[0];
				}
				else if (count4 == 2 & count2 == 2)
				{
					// Within each pair, the point with the larger X becomes the side corner on the
					// right, or the bottom corner on the left.
					if (((Point)ItsBottomRight[0]).X > ((Point)ItsBottomRight[1]).X)
					{
						rightPoint = (Point)ItsBottomRight[0];
						topPoint = (Point)ItsBottomRight[1];
					}
					else {
						rightPoint = (Point)ItsBottomRight[1];
						topPoint = (Point)ItsBottomRight[0];
					}
					if (((Point)ItsTopLeft[0]).X > ((Point)ItsTopLeft[1]).X)
					{
						leftPoint = (Point)ItsTopLeft[1];
						bottomPoint = (Point)ItsTopLeft[0];
					}
					else {
						leftPoint = (Point)ItsTopLeft[0];
						bottomPoint = (Point)ItsTopLeft[1];
					}
				}
				else if (count3 == 2 & count1 == 2)
				{
					if (((Point)ItsBottomLeft[0]).X > ((Point)ItsBottomLeft[1]).X)
					{
						topPoint = (Point)ItsBottomLeft[0];
						leftPoint = (Point)ItsBottomLeft[1];
					}
					else {
						topPoint = (Point)ItsBottomLeft[1];
						leftPoint = (Point)ItsBottomLeft[0];
					}
					if (((Point)ItsTopRight[0]).X > ((Point)ItsTopRight[1]).X)
					{
						bottomPoint = (Point)ItsTopRight[1];
						rightPoint = (Point)ItsTopRight[0];
					}
					else {
						bottomPoint = (Point)ItsTopRight[0];
						rightPoint = (Point)ItsTopRight[1];
					}
				}

				//slopes of the four sides of the region of interest
				double slopeTopLeft = (topPoint.Y - leftPoint.Y) / (double)(topPoint.X - leftPoint.X);
				double slopeTopRight = (topPoint.Y - rightPoint.Y) / (double)(topPoint.X - rightPoint.X);
				double slopeLeftBottom = (leftPoint.Y - bottomPoint.Y) / (double)(leftPoint.X - bottomPoint.X);
				double slopeRightBottom = (rightPoint.Y - bottomPoint.Y) / (double)(rightPoint.X - bottomPoint.X);

				//copy the image into rgbValues
				System.Runtime.InteropServices.Marshal.Copy(ptr, rgbValues, 0, bytes);

				// Rows are limited to the bitmap height so the row offset stays inside the buffer.
				int i = topPoint.Y;
				int j = bottomPoint.Y;
				if (i < 0)
					i = 0;
				if (j > bm.Height - 1)
					j = bm.Height - 1;

				double xL = 0, xR = 0;
				double leftSlope = 0, rightSlope = 0;
				double leftStartX = 0, leftStartY = 0, rightStartX = 0, rightStartY = 0;
				int intStride = bd.Stride;
				//bytes of a pixel: 3 in a 24-bit image, 4 in a 32-bit one
				int bpp = Image.GetPixelFormatSize(bm.PixelFormat) / 8;
				double Brightness = 0;
				int blue = 0, green = 0, red = 0;

				//loop through the rows of the ROI area to build its histogram
				for (; i <= j; i++)
				{
					// Above the left corner's Y the left edge runs from the top corner. From that
					// row down it runs from the left corner to the bottom corner. The right edge
					// works the same way.
					if (i < leftPoint.Y)
					{
						leftSlope = slopeTopLeft;
						leftStartY = topPoint.Y;
						leftStartX = topPoint.X;
					}
					else {
						leftSlope = slopeLeftBottom;
						leftStartY = leftPoint.Y;
						leftStartX = leftPoint.X;
					}
					if (i < rightPoint.Y)
					{
						rightSlope = slopeTopRight;
						rightStartY = topPoint.Y;
						rightStartX = topPoint.X;
					}
					else {
						rightSlope = slopeRightBottom;
						rightStartY = rightPoint.Y;
						rightStartX = rightPoint.X;
					}
					// The edge x is found by inverting the line equation. In the example, the
					// top-left edge from (10,0) to (0,10) has slope −1, so row 5 gives 10 + 5 / −1
					// = 5.
					xL = leftStartX + (i - leftStartY) / leftSlope;
					xR = rightStartX + (i - rightStartY) / rightSlope;
					if (leftSlope == 0 | double.IsNaN(leftSlope))
						xL = leftStartX;
					if (rightSlope == 0 | double.IsNaN(rightSlope))
						xR = rightStartX;
					if (xR > bm.Width - 1)
						xR = bm.Width - 1;
					if (xL < 0)
						xL = 0;

					int rowOffset = checked(i * intStride);
					int xLx = checked((int)System.Math.Round(xL));
					int xRx = checked((int)System.Math.Round(xR));
					for (int k = xLx; k <= xRx; k++)
					{
						int pixelIndex = checked(rowOffset + bpp * k);
						blue = rgbValues[pixelIndex];
						green = rgbValues[pixelIndex + 1];
						red = rgbValues[pixelIndex + 2];
						// GetBrightness gives (max + min) / 2 of the RGB channels, the same HSL
						// lightness computed later. Scaling it to 0–255 makes it a histogram
						// index.
						Brightness = Color.FromArgb(255, red, green, blue).GetBrightness() * 255f;
						Hist[(int)System.Math.Round(Brightness)] = Hist[(int)System.Math.Round(Brightness)] + 1;
					}
				}

				//find the darkest and brightest values of the ROI histogram
				int minBrightness = 255;
				int maxBrightness = 0;

				// The top-down scan finds the brightest value, and the bottom-up scan finds the
				// darkest. If every pixel in the region has one lightness, the range is reset to
				// 0–255, which makes the mapping below almost unchanged.
				for (int t = 255; t >= 0; t--)
				{
					if (Hist[t] > 0)
					{
						maxBrightness = t;
						break;
					}
				}

				for (int t = 0; t <= 255; t++)
				{
					if (Hist[t] > 0)
					{
						minBrightness = t;
						break;
					}
				}

				if (maxBrightness == minBrightness)
				{
					maxBrightness = 255;
					minBrightness = 0;
				}

				// For example, a darkest value of 50 and a brightest of 200 give a factor of
				// 255/150 = 1.7, a centre of 125 and a shift of −2/255. Lightness 50/255 then maps
				// to about −0.003, which is clamped to 0, and 200/255 maps to about 0.996.
				double b_ContrastFactor = -1 / ((minBrightness - maxBrightness) / 255.0);
				double b_Centre = (minBrightness + maxBrightness) / 2.0;
				double b_DcrBright = -((127 - b_Centre) / 255.0);

				float[] ArrRGB = new float[4];
				float[] vRGB = new float[4];

				//each pixel of each row; a row's padding up to the stride holds none
				int glen = bm.Width * bm.Height;
				for (int p = 0; p <= glen - 1; p++)
				{
					// Row and column come from p, and the stride is used for the row step so
					// padding bytes are never read as pixels.
					int x0 = p / bm.Width * intStride + p % bm.Width * bpp;
					try {
						blue = rgbValues[x0];
						green = rgbValues[x0 + 1];
						red = rgbValues[x0 + 2];

						float rr = red / 255f;
						float gg = green / 255f;
						float bb = blue / 255f;

						//min/max RGB values
						float cmax = rr;
						float cmin = rr;

						if (gg > cmax)
							cmax = gg;
						if (bb > cmax)
							cmax = bb;
						if (gg < cmin)
							cmin = gg;
						if (bb < cmin)
							cmin = bb;

						//calculate luminance
						float HSL_l = (cmax + cmin) / 2f;

						//greyscale
						if (red == green && green == blue)
						{
							Brightness = 0;
						}
						else {
							rr = red / 255f;
							gg = green / 255f;
							bb = blue / 255f;

							float HSL_h = 0;
							cmax = rr;
							cmin = rr;

							if (gg > cmax)
								cmax = gg;
							if (bb > cmax)
								cmax = bb;
							if (gg < cmin)
								cmin = gg;
							if (bb < cmin)
								cmin = bb;

							float delta = cmax - cmin;

							// Hue is computed in 60° sectors by which channel is largest. A
							// negative result, as when blue is above green in a red-dominant
							// pixel, is wrapped by adding 360.
							if (rr == cmax)
								HSL_h = (gg - bb) / delta;
							else if (gg == cmax)
								HSL_h = 2f + (bb - rr) / delta;
							else if (bb == cmax)
								HSL_h = 4f + (rr - gg) / delta;

							HSL_h *= 60f;
							if (HSL_h < 0)
								HSL_h += 360f;

							Brightness = HSL_h;
						}

						//min/max RGB values
						rr = red / 255f;
						gg = green / 255f;
						bb = blue / 255f;
						cmax = rr;
						cmin = rr;

						if (gg > cmax)
							cmax = gg;
						if (bb > cmax)
							cmax = bb;
						if (gg < cmin)
							cmin = gg;
						if (bb < cmin)
							cmin = bb;

						//saturation
						float HSL_s;
						if (cmax == cmin)
							HSL_s = 0;
						else {
							float HSL_l2 = (cmax + cmin) / 2f;
							if (HSL_l2 <= 0.5)
								HSL_s = (cmax - cmin) / (cmax + cmin);
							else {
								HSL_s = (cmax - cmin) / (2f - cmax - cmin);
							}
						}

						//luminance
						double HSL_m1 = (HSL_l - b_DcrBright - 0.5) * b_ContrastFactor + 0.5;
						if (HSL_m1 > 1)
						{
							HSL_m1 = 1;
						}
						else if (HSL_m1 < 0)
						{
							HSL_m1 = 0;
						}

						double HSL_m2 = HSL_s;

						//hue
						double HSL_h2 = Brightness / 360.0;

						// Zero lightness gives black, and zero saturation gives grey at that
						// lightness. Otherwise the standard HSL-to-RGB step places each channel a
						// third of a turn apart on the hue circle.
						if (HSL_m1 == 0)
						{
							vRGB[0] = 0;
							vRGB[1] = 0;
							vRGB[2] = 0;
						}
						else if (HSL_m2 == 0)
						{
							vRGB[0] = (float)(HSL_m1);
							vRGB[1] = (float)(HSL_m1);
							vRGB[2] = (float)(HSL_m1);
						}
						else {
							double t1;
							double t2;
							double hue = (HSL_h2);

							if (HSL_m1 <= 0.5)
								t2 = HSL_m1 * (1 + HSL_m2);
							else {
								t2 = HSL_m1 + HSL_m2 - HSL_m1 * HSL_m2;
							}
							t1 = 2 * HSL_m1 - t2;

							ArrRGB[0] = (float)(hue + 1 / (double)(3));
							ArrRGB[1] = ((float)(hue));
							ArrRGB[2] = (float)(hue - 1 / (double)(3));

							for (int n = 0; n <= 2; n++)
							{
								if (ArrRGB[n] < 0)
									ArrRGB[n] += 1;
								if (ArrRGB[n] > 1)
									ArrRGB[n] -= 1;

								if ((6d * ArrRGB[n]) < 1)
									vRGB[n] = (float)(t1 + (t2 - t1) * ArrRGB[n] * 6);
								else if ((2d * ArrRGB[n]) < 1)
									vRGB[n] = ((float)(t2));
								else if ((3d * ArrRGB[n]) < 2)
									vRGB[n] = (float)(t1 + (t2 - t1) * ((2 / (double)(3)) - ArrRGB[n]) * 6);
								else {
									vRGB[n] = ((float)(t1));
								}
							}
						}
						// vRGB holds red, green and blue in that order, so they are written back
						// reversed into the blue-first byte layout. The clamped 0–1 values always
						// fit in a byte.
						rgbValues[x0] = checked((byte)System.Math.Round(vRGB[2] * 255f));
						rgbValues[x0 + 1] = checked((byte)System.Math.Round(vRGB[1] * 255f));
						rgbValues[x0 + 2] = checked((byte)System.Math.Round(vRGB[0] * 255f));
					}
					catch (Exception ex) {
					}
				}

				//copy rgbValues into the memory address of image
				System.Runtime.InteropServices.Marshal.Copy(rgbValues, 0, ptr, bytes);

				//release
				bm.UnlockBits(bd);
				rgbValues = null;
				bd = null;

				functionReturnValue = false;
			}
			catch (Exception ex) {
				if (ex.Message.Contains("Index was outside the bounds of the array"))
				{
					return false;
				}
				else {
					functionReturnValue = true;
				}
			}
			finally {
				//release the bitmap when an exception left it locked
				if (bd != null)
					bm.UnlockBits(bd);
			}

			return functionReturnValue;
		}
	}

}
