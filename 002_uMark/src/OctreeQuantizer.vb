Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Global.uMarkLib

    ''' <summary>
    ''' Reduces an image to an 8-bit palette image of at most maxColors colours. Each level of the
    ''' octree splits the colour cube by one more bit of red, green and blue, down to maxColorBits
    ''' levels; whenever there are more leaves than maxColors, the deepest node is merged into one
    ''' leaf. Each palette entry is the average colour of the pixels in its leaf.
    ''' </summary>
    Public Class OctreeQuantizer

        ''' <summary>
        ''' One octree node. Red, Green and Blue are running sums over the Count pixels that reach
        ''' it, not averages, and Index is set only on leaves by FillPalette.
        ''' </summary>
        Private Class Node
            Public Children(7) As Node
            Public IsLeaf As Boolean
            Public Count As Integer
            Public Red As Long
            Public Green As Long
            Public Blue As Long
            Public Index As Integer
        End Class

        Private ReadOnly _maxColors As Integer
        Private ReadOnly _maxColorBits As Integer
        Private _root As Node
        ''' <summary>
        ''' Current leaf count, kept in step by AddColor and Reduce; Quantize compares it with
        ''' _maxColors after every pixel.
        ''' </summary>
        Private _leaves As Integer
        ''' <summary>
        ''' One list of inner nodes per tree level, in creation order; Reduce takes from the end of
        ''' the deepest non-empty list.
        ''' </summary>
        Private _reducible() As List(Of Node)

        Public Sub New(ByVal maxColors As Integer, ByVal maxColorBits As Integer)
            _maxColors = maxColors
            _maxColorBits = maxColorBits
        End Sub

        Public Function Quantize(ByVal image As Image) As Bitmap
            Dim w As Integer = image.Width
            Dim h As Integer = image.Height
            Dim pixels(w * h - 1) As Integer
            Using src As New Bitmap(w, h, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(src)
                    g.DrawImage(image, 0, 0, w, h)
                End Using
                Dim data As BitmapData = src.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                For y As Integer = 0 To h - 1
                    ' Copied one row at a time so each row starts at Scan0 plus a multiple of
                    ' Stride, not of w * 4.
                    Marshal.Copy(data.Scan0 + y * data.Stride, pixels, y * w, w)
                Next
                src.UnlockBits(data)
            End Using

            _root = New Node
            _leaves = 0
            ' Reset on every call, so one instance can quantize several images in turn.
            ReDim _reducible(_maxColorBits - 1)
            For i As Integer = 0 To _maxColorBits - 1
                _reducible(i) = New List(Of Node)
            Next
            _reducible(0).Add(_root)
            For Each p As Integer In pixels
                AddColor(p)
                ' Reducing after each pixel keeps the leaf count at or below _maxColors
                ' throughout, not only at the end.
                While _leaves > _maxColors
                    Reduce()
                End While
            Next

            Dim result As New Bitmap(w, h, PixelFormat.Format8bppIndexed)
            Dim colors As New List(Of Color)
            FillPalette(_root, colors)
            Dim pal As ColorPalette = result.Palette
            For i As Integer = 0 To pal.Entries.Length - 1
                ' The indexed palette has a fixed number of entries; any beyond the leaf colours
                ' are filled with black.
                pal.Entries(i) = If(i < colors.Count, colors(i), Color.Black)
            Next
            result.Palette = pal

            Dim indexes As New Dictionary(Of Integer, Byte)
            Dim row(w - 1) As Byte
            Dim outData As BitmapData = result.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed)
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    ' Alpha is masked off, so the cache key is the RGB value alone, which is all
                    ' ChildIndex looks at.
                    Dim rgb As Integer = pixels(y * w + x) And &HFFFFFF
                    Dim index As Byte
                    If Not indexes.TryGetValue(rgb, index) Then
                        ' Every pixel's colour was added to the tree, so its path ends at a leaf.
                        index = CByte(FindLeaf(rgb).Index)
                        indexes.Add(rgb, index)
                    End If
                    row(x) = index
                Next
                Marshal.Copy(row, 0, outData.Scan0 + y * outData.Stride, w)
            Next
            result.UnlockBits(outData)
            Return result
        End Function

        Private Function ChildIndex(ByVal rgb As Integer, ByVal level As Integer) As Integer
            Dim shift As Integer = 7 - level
            ' Takes bit 7 - level of each channel and packs them as red, green, blue into 0 to 7.
            ' For example, at level 0 red &H80, green &H00 and blue &HFF give 4 + 0 + 1 = 5.
            Return (((rgb >> (16 + shift)) And 1) << 2) Or (((rgb >> (8 + shift)) And 1) << 1) Or ((rgb >> shift) And 1)
        End Function

        Private Sub AddColor(ByVal argb As Integer)
            Dim node As Node = _root
            For level As Integer = 0 To _maxColorBits - 1
                ' A node merged by Reduce is now a leaf, so later pixels of that colour stop here
                ' and add to its sums.
                If node.IsLeaf Then Exit For
                Dim i As Integer = ChildIndex(argb, level)
                If node.Children(i) Is Nothing Then
                    Dim child As New Node
                    ' Nodes at the last level are leaves at once; shallower ones are registered as
                    ' candidates for Reduce.
                    If level + 1 = _maxColorBits Then
                        child.IsLeaf = True
                        _leaves += 1
                    Else
                        _reducible(level + 1).Add(child)
                    End If
                    node.Children(i) = child
                End If
                node = node.Children(i)
            Next
            node.Count += 1
            node.Red += (argb >> 16) And &HFF
            node.Green += (argb >> 8) And &HFF
            node.Blue += argb And &HFF
        End Sub

        ' Merges the children of the most recently added node of the deepest level that still
        ' has inner nodes. Those children are all leaves, since no deeper inner node is left.
        Private Sub Reduce()
            Dim level As Integer = _maxColorBits - 1
            While _reducible(level).Count = 0
                level -= 1
            End While
            Dim list As List(Of Node) = _reducible(level)
            Dim node As Node = list(list.Count - 1)
            list.RemoveAt(list.Count - 1)
            Dim merged As Integer = 0
            For i As Integer = 0 To 7
                Dim child As Node = node.Children(i)
                If child IsNot Nothing Then
                    node.Count += child.Count
                    node.Red += child.Red
                    node.Green += child.Green
                    node.Blue += child.Blue
                    node.Children(i) = Nothing
                    merged += 1
                End If
            Next
            node.IsLeaf = True
            ' Merging k leaves into one removes k - 1 leaves, e.g. 3 children lower the count by
            ' 2. The node itself was counted as an inner node, not a leaf.
            _leaves -= merged - 1
        End Sub

        Private Sub FillPalette(ByVal node As Node, ByVal colors As List(Of Color))
            If node.IsLeaf Then
                ' Indexes follow depth-first order over child slots 0 to 7, matching the order
                ' colours are added.
                node.Index = colors.Count
                ' Integer division truncates, e.g. a Red sum of 511 over 2 pixels gives 255.
                colors.Add(Color.FromArgb(CInt(node.Red \ node.Count), CInt(node.Green \ node.Count), CInt(node.Blue \ node.Count)))
                Exit Sub
            End If
            For Each child As Node In node.Children
                If child IsNot Nothing Then FillPalette(child, colors)
            Next
        End Sub

        Private Function FindLeaf(ByVal rgb As Integer) As Node
            Dim node As Node = _root
            Dim level As Integer = 0
            ' Follows the same ChildIndex path as AddColor until the leaf that absorbed the
            ' colour.
            While Not node.IsLeaf
                node = node.Children(ChildIndex(rgb, level))
                level += 1
            End While
            Return node
        End Function

    End Class

End Namespace
