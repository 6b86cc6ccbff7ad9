// Stand-in for BarcodeLib (the barcode drawing library): only what 005_EmailSms WordInterop.GenerateBarcode calls.
// The bars are drawn by ZXing.Net; like BarcodeLib, 12 digits get their check digit and the image is turned by RotateFlipType.
using System;
using System.Drawing;
using ZXing;
using ZXing.Common;

namespace BarcodeLib
{
    public enum TYPE { EAN13 }

    public class Barcode : IDisposable
    {
        public RotateFlipType RotateFlipType { get; set; } = RotateFlipType.RotateNoneFlipNone;

        public Image Encode(TYPE iType, string stringToEncode, int width, int height)
        {
            var writer = new BarcodeWriter { Format = BarcodeFormat.EAN_13, Options = new EncodingOptions { Width = width, Height = height, PureBarcode = true, Margin = 0 } };
            // Redrawn as 32bpp at 96 dpi: libgdiplus (Mono) crashes rotating ZXing's 24bpp bitmap, which also has no resolution.
            Bitmap image;
            using (var drawn = writer.Write(stringToEncode)) image = new Bitmap(drawn);
            image.SetResolution(96, 96);
            image.RotateFlip(RotateFlipType);
            return image;
        }

        public void Dispose() { }
    }
}
