// Stand-in for Microsoft.Drawing, the Windows CE imaging API: an image made from the bytes of a
// PNG, BMP, JPEG or GIF file. Only the members that the program calls are here.
using System.IO;

namespace Microsoft.Drawing
{
    public interface IImage { }

    public enum BufferDisposalFlag { BufferDisposalFlagNone = 0 }

    public class ImagingFactory
    {
        private class DecodedImage : IImage
        {
            public System.Drawing.Image Image;
        }

        public static ImagingFactory GetImaging() { return new ImagingFactory(); }

        public void CreateImageFromBuffer(byte[] buffer, uint size, BufferDisposalFlag disposalFlag, out IImage image)
        {
            var bytes = new byte[size];
            System.Array.Copy(buffer, bytes, size);
            image = new DecodedImage { Image = System.Drawing.Image.FromStream(new MemoryStream(bytes)) };
        }
    }
}
