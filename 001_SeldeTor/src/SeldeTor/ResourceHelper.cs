using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;

namespace SeldeTor
{
    /// <summary>
    /// Loads bitmaps embedded in the program's assemblies by their manifest name, e.g.
    /// "GPSMissionWM5PPC.Graphics_240x320.header.png". Each name is loaded once and shared.
    /// </summary>
    public static class ResourceHelper
    {
        private static Dictionary<string, BitmapResourceHelper> bitmaps = new Dictionary<string, BitmapResourceHelper>();

        /// <summary>
        /// Returns the shared bitmap for the manifest name and counts one more user, or null when
        /// no loaded assembly holds the resource. The bitmap is 32 bpp, so callers may draw into
        /// it with Graphics.FromImage (which changes it for every user).
        /// </summary>
        public static Bitmap LoadBitmapResource(string name)
        {
            BitmapResourceHelper entry;
            if (!bitmaps.TryGetValue(name, out entry))
            {
                Bitmap data = LoadFromAssemblies(name);
                if (data == null)
                {
                    return null;
                }
                entry = new BitmapResourceHelper();
                entry.name = name;
                entry.data = data;
                bitmaps.Add(name, entry);
            }
            entry.referenceCounter++;
            return entry.data;
        }

        /// <summary>
        /// Disposes and forgets the bitmaps nobody uses any more (reference count zero).
        /// </summary>
        public static void checkForUnusedBitmaps()
        {
            foreach (BitmapResourceHelper entry in new List<BitmapResourceHelper>(bitmaps.Values))
            {
                if (entry.referenceCounter <= 0)
                {
                    entry.data.Dispose();
                    bitmaps.Remove(entry.name);
                }
            }
        }

        /// <summary>
        /// Looks in the entry assembly first, then in every other loaded assembly.
        /// </summary>
        private static Bitmap LoadFromAssemblies(string name)
        {
            List<Assembly> assemblies = new List<Assembly>();
            if (Assembly.GetEntryAssembly() != null)
            {
                assemblies.Add(Assembly.GetEntryAssembly());
            }
            assemblies.AddRange(AppDomain.CurrentDomain.GetAssemblies());
            foreach (Assembly assembly in assemblies)
            {
                if (assembly.IsDynamic)
                {
                    continue;
                }
                using (Stream stream = assembly.GetManifestResourceStream(name))
                {
                    if (stream != null)
                    {
                        // The copy is 32 bpp ARGB even when the PNG is palette-indexed, and no
                        // longer needs the stream.
                        using (Bitmap decoded = new Bitmap(stream))
                        {
                            return new Bitmap(decoded);
                        }
                    }
                }
            }
            return null;
        }
    }
}
