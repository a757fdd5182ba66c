' Applies the photo filter selected in Main.SelectedFilter to a bitmap and returns the result.
' Each case chains FilterEffects and AForge filters, and every step replaces bmp with the previous
' step's output, so the order of steps changes the final look.
Imports System.Drawing

Module FilterModule
   Function ApplyFilter(bmp As Bitmap) As Bitmap
      ' The corner radius is 2.5% of the width, but never below 10 pixels: a width of 1000 gives
      ' 25, while a width of 200 gives 5, which is raised to 10. Only the Rounded case uses it.
      Dim cornerRadius = Math.Max(Convert.ToInt32(bmp.Width * 2.5 / 100), 10)
      Select Case Main.SelectedFilter
         Case Filter.Paris
            bmp = FilterEffects.Effects.Grayscale(bmp)
            Return bmp
         Case Filter.Vintage
            bmp = FilterEffects.Effects.Sepia(bmp)
            bmp = New AForge.Imaging.Filters.ContrastCorrection(10).Apply(bmp)
            Return bmp
         Case Filter.Matrix
            bmp = FilterEffects.Effects.Sepia(bmp)
            bmp = New AForge.Imaging.Filters.HueModifier(115).Apply(bmp)
            bmp = New AForge.Imaging.Filters.ContrastCorrection(10).Apply(bmp)
            Return bmp
         Case Filter.Lumina
            ' LevelsLinear stretches the input range 0–191 onto the full range, so a channel value
            ' of 191 or more becomes 255 and the image brightens evenly.
            bmp = New AForge.Imaging.Filters.LevelsLinear With {
               .InRed = New AForge.IntRange(0, 191),
               .InGreen = New AForge.IntRange(0, 191),
               .InBlue = New AForge.IntRange(0, 191)}.Apply(bmp)
            Return bmp
         Case Filter.Rome
            bmp = New AForge.Imaging.Filters.ContrastCorrection(20).Apply(bmp)
            bmp = FilterEffects.Effects.ColorVignette(bmp, Color.White)
            Return bmp
         Case Filter.Delhi
            bmp = New AForge.Imaging.Filters.ContrastCorrection(10).Apply(bmp)
            bmp = FilterEffects.Effects.Saturation(bmp, 2)
            ' The channels get different upper bounds, so blue (151 becomes 255) is brightened
            ' more than red (191 becomes 255).
            bmp = New AForge.Imaging.Filters.LevelsLinear With {
               .InRed = New AForge.IntRange(0, 191),
               .InGreen = New AForge.IntRange(0, 171),
               .InBlue = New AForge.IntRange(0, 151)}.Apply(bmp)
            Return bmp
         Case Filter.Bubblegum
            ' Green keeps its default full range, so only red and blue are lifted.
            bmp = New AForge.Imaging.Filters.LevelsLinear With {
               .InRed = New AForge.IntRange(0, 143),
               .InBlue = New AForge.IntRange(0, 143)}.Apply(bmp)
            Return bmp
         Case Filter.Rounded
            bmp = FilterEffects.Effects.RoundCorners(bmp, cornerRadius, Color.Transparent)
            Return bmp
         Case Filter.Earth
            bmp = New AForge.Imaging.Filters.LevelsLinear With {
               .InRed = New AForge.IntRange(0, 191),
               .InGreen = New AForge.IntRange(0, 171),
               .InBlue = New AForge.IntRange(0, 151)}.Apply(bmp)
            ' The levels step runs before grayscale, so the uneven channel boost changes the
            ' resulting gray tones.
            bmp = FilterEffects.Effects.Grayscale(bmp)
            bmp = FilterEffects.Effects.Vignette(bmp)
            Return bmp
         Case Filter.OldTV
            bmp = New AForge.Imaging.Filters.LevelsLinear With {
               .InRed = New AForge.IntRange(0, 127),
               .InGreen = New AForge.IntRange(0, 127),
               .InBlue = New AForge.IntRange(0, 127)}.Apply(bmp)
            ' Mapping 0–127 onto the full range doubles each value and clips the upper half to
            ' white.
            bmp = FilterEffects.Effects.ColorVignette(bmp, Color.Black)
            bmp = FilterEffects.Effects.Grayscale(bmp)
            Return bmp
         Case Filter.Evening
            bmp = New AForge.Imaging.Filters.BrightnessCorrection(40).Apply(bmp)
            bmp = New AForge.Imaging.Filters.ContrastCorrection(-20).Apply(bmp)
            Return bmp
         Case Filter.Haze
            bmp = FilterEffects.Effects.ColorVignette(bmp, Color.White)
            Return bmp
         Case Filter.KeyHole
            bmp = FilterEffects.Effects.ColorVignette(bmp, Color.Black)
            Return bmp

      End Select
      ' Any filter value without a case returns the bitmap unchanged.
      Return bmp
   End Function
End Module
