// Stand-in for Aspose.Imaging (an imaging engine, not rebuilt): raster images are loaded, turned,
// greyscaled and saved through the framework's System.Drawing.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Aspose.Imaging {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Imaging", stream); }
	}

	public enum RotateFlipType { Rotate90FlipNone = 1 }

	public abstract class DisposableObject : IDisposable {
		public bool Disposed { get; private set; }
		public void Dispose() {
			if (Disposed) return;
			Disposed = true;
			ReleaseResources();
		}
		protected virtual void ReleaseResources() { }
	}

	public abstract class Image : DisposableObject {
		// Loads a raster file (BMP, JPEG, PNG, GIF, TIFF); throws when it is no image.
		public static Image Load(string filePath) {
			using (FileStream oFS = new FileStream(filePath, FileMode.Open, FileAccess.Read)) {
				return new RasterCachedImage(new Bitmap(oFS));
			}
		}

		public abstract int Width { get; }
		public abstract int Height { get; }
		public abstract void RotateFlip(RotateFlipType rotateFlipType);
		public abstract void Save(Stream stream);
		public abstract void Save(Stream stream, ImageOptions.ImageOptionsBase optionsBase);
	}

	public abstract class RasterImage : Image { }

	public class RasterCachedImage : RasterImage {
		private Bitmap moBitmap;
		private readonly ImageFormat moFormat;

		internal RasterCachedImage(Bitmap bitmap) {
			moBitmap = bitmap;
			moFormat = bitmap.RawFormat;
		}

		public override int Width { get { return moBitmap.Width; } }
		public override int Height { get { return moBitmap.Height; } }

		public override void RotateFlip(RotateFlipType rotateFlipType) {
			moBitmap.RotateFlip((System.Drawing.RotateFlipType)(int)rotateFlipType);
		}

		public void Grayscale() {
			Bitmap oGrey = new Bitmap(moBitmap.Width, moBitmap.Height);
			ColorMatrix oMatrix = new ColorMatrix(new float[][] {
				new float[] { 0.299f, 0.299f, 0.299f, 0, 0 },
				new float[] { 0.587f, 0.587f, 0.587f, 0, 0 },
				new float[] { 0.114f, 0.114f, 0.114f, 0, 0 },
				new float[] { 0, 0, 0, 1, 0 },
				new float[] { 0, 0, 0, 0, 1 }
			});
			using (ImageAttributes oAttributes = new ImageAttributes())
			using (Graphics oGraphics = Graphics.FromImage(oGrey)) {
				oAttributes.SetColorMatrix(oMatrix);
				oGraphics.DrawImage(moBitmap, new System.Drawing.Rectangle(0, 0, moBitmap.Width, moBitmap.Height), 0, 0, moBitmap.Width, moBitmap.Height, GraphicsUnit.Pixel, oAttributes);
			}
			moBitmap.Dispose();
			moBitmap = oGrey;
		}

		// Saves in the format the image was loaded in.
		public override void Save(Stream stream) {
			moBitmap.Save(stream, ImageFormat.MemoryBmp.Equals(moFormat) ? ImageFormat.Png : moFormat);
		}

		public override void Save(Stream stream, ImageOptions.ImageOptionsBase optionsBase) {
			if (optionsBase == null) {
				Save(stream);
				return;
			}
			moBitmap.Save(stream, optionsBase.Format);
		}

		protected override void ReleaseResources() { moBitmap.Dispose(); }
	}
}

namespace Aspose.Imaging.ImageOptions {
	public abstract class ImageOptionsBase : DisposableObject {
		internal abstract System.Drawing.Imaging.ImageFormat Format { get; }
	}

	public class JpegOptions : ImageOptionsBase {
		internal override System.Drawing.Imaging.ImageFormat Format { get { return System.Drawing.Imaging.ImageFormat.Jpeg; } }
	}
}
