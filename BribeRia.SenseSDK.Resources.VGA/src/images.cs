/*
 * Loads PNG images embedded in the executing assembly, building the resource name from a fixed
 * prefix, the given name and ".png"; one method returns the resource stream, the other returns a
 * rewound in-memory copy.
 */
using System.Reflection;
using System.IO;

namespace BribeRia.SenseSDK.Resources.VGA
{
   public class Images
    {
        public Stream GetImageFromResource(string resource)
        {
            var assembly = Assembly.GetExecutingAssembly();
              // Yields null when no embedded resource has that exact name.
              Stream image = assembly.GetManifestResourceStream("BribeRia.SenseSDK.Resources.VGA.images." + resource + ".png");
              return image;
            
        }
        public MemoryStream GetIImageFromResource(string resource)
        {
            var assembly = Assembly.GetExecutingAssembly();
              Stream source = assembly.GetManifestResourceStream("BribeRia.SenseSDK.Resources.VGA.images." + resource + ".png");
              if (source == null)
                  return null;
              MemoryStream image = new MemoryStream();
              byte[] buffer = new byte[4096];
              int read;
              // Copies in 4096-byte chunks until Read returns 0.
              while ((read = source.Read(buffer, 0, buffer.Length)) > 0)
                  image.Write(buffer, 0, read);
              source.Close();
              // Rewinds so callers read the copy from its start.
              image.Position = 0;
              return image;
            
        }
    }
}
