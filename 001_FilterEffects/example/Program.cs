// Example: applies each effect of FilterEffects.Effects to an image file and writes one PNG per effect.
// Usage: mono FilterEffects.Example.exe <image file> <output folder>
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace FilterEffects.Example
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            // Exits with code 2 before the output folder is created or the image is read, so a
            // wrong argument count leaves nothing on disk.
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: FilterEffects.Example.exe <image file> <output folder>");
                return 2;
            }
            // Creates the folder and any missing parent folders; a folder that already exists is
            // not an error.
            Directory.CreateDirectory(args[1]);
            Bitmap source;
            using (Image loaded = Image.FromFile(args[0]))
                source = new Bitmap(loaded); // a copy, so the file is closed
            Font font = new Font(FontFamily.GenericSansSerif, 36, FontStyle.Bold);
            // Each entry is a lambda, so an effect runs only when the loop reaches it and its
            // bitmap can be saved and disposed before the next one is made. All lambdas share the
            // one source bitmap, and Sepia, Rotate and Saturation each get a fresh copy, so
            // whatever they do to their argument never reaches that shared source.
            var results = new Dictionary<string, Func<Bitmap>>
            {
                { "RoundCorners", () => Effects.RoundCorners(source, 30, Color.White) },
                { "TV", () => Effects.TV(source, 20, 10, Color.Black) },
                { "Vignette", () => Effects.Vignette(source) },
                { "ColorVignette", () => Effects.ColorVignette(source, Color.DarkBlue) },
                { "Sepia", () => Effects.Sepia(new Bitmap(source)) },
                { "Contrast", () => Effects.Contrast(source, 40) },
                { "Grayscale", () => Effects.Grayscale(source) },
                { "Border", () => Effects.Border(source, 15, Color.Black) },
                { "Rotate", () => Effects.Rotate(new Bitmap(source), 90) },
                { "Saturation", () => Effects.Saturation(new Bitmap(source), 2f) },
                { "OutlineText", () => Effects.GenerateOutlineText("FilterEffects", font, 100, 400, 3, Color.Red, new StringFormat()) },
                { "OutlineTextPath", () => Effects.GenerateOutlineText("FilterEffects", font, 2, Color.Blue, new StringFormat()) },
                { "3DText", () => Effects.Generate3DText("FilterEffects", font, 100, 400, 2, Color.Black, Color.Gold, Color.Gray, 5, new Point(5, 5), new StringFormat()) },
                { "ColoredOutlineText", () => Effects.GenerateColoredOutlineText("FilterEffects", font, 100, 400, 3, Color.Black, Color.Yellow, new StringFormat()) },
            };
            foreach (var pair in results)
            {
                // The file is named after the key, so the "Sepia" entry is written to Sepia.png
                // inside the output folder.
                string file = Path.Combine(args[1], pair.Key + ".png");
                using (Bitmap result = pair.Value())
                    result.Save(file, ImageFormat.Png);
                Console.WriteLine(file);
            }
            // Reached only when every effect has been saved; an effect or save that throws ends
            // the program with that exception instead.
            return 0;
        }
    }
}
