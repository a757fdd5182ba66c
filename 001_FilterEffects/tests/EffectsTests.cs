using System.Drawing;
using Xunit;
namespace FilterEffects.Tests
{
    public class EffectsTests
    {
        [Fact]
        public void SepiaTintsGreyRedAboveBlue()
        {
            var grey = new Bitmap(4, 4);
            using (var g = Graphics.FromImage(grey)) g.Clear(Color.FromArgb(100, 100, 100));
            Color c = Effects.Sepia(grey).GetPixel(1, 1);
            Assert.True(c.R > c.G && c.G > c.B);
        }
    }
}
