''' <summary>
''' Checks that dropping a bitmap on the chopper form cuts it into tiles with power-of-two sides no
''' larger than 512. The tiles are saved as numbered bitmaps beside the source and listed in a CSV
''' file. Each test builds a source in a fresh temp folder with MakeBitmap, drops it through
''' ChopperForm.DropFile, then reads the tiles back from disk.
''' </summary>
Public Class ChopperTests

    Private Shared Function Shade(ByVal x As Integer, ByVal y As Integer) As Color
        ' Red and green carry x and y modulo 256 and blue packs the 256-pixel blocks, so (300, 20)
        ' gives 44, 20, 40; for 1300 by 600 blue peaks at 5 * 40 + 2 = 202.
        Return Color.FromArgb(255, x Mod 256, y Mod 256, (x \ 256) * 40 + (y \ 256))
    End Function

    ' Each pixel gets its own colour, so a tile's pixel tells where it was cut from.
    Private Shared Sub MakeBitmap(ByVal sFile As String, ByVal nWidth As Integer, ByVal nHeight As Integer)
        Using bm As New Bitmap(nWidth, nHeight)
            For y As Integer = 0 To nHeight - 1
                For x As Integer = 0 To nWidth - 1
                    bm.SetPixel(x, y, Shade(x, y))
                Next
            Next
            bm.Save(sFile, Imaging.ImageFormat.Bmp)
        End Using
    End Sub

    <Fact>
    Public Sub DroppedBitmapIsCutIntoPowerOfTwoTilesListedInCsv()
        Dim sDir As String = TempFolder()
        MakeBitmap(Path.Combine(sDir, "map.bmp"), 1300, 600)
        ' The bitmap lies outside the current directory.
        Directory.SetCurrentDirectory(TempFolder())
        Using f As New ChopperForm()
            f.DropFile(Path.Combine(sDir, "map.bmp"))
        End Using

        Dim lines() As String = File.ReadAllLines(Path.Combine(sDir, "map.csv"))
        ' The header holds width, height, column count and row count; 1300 splits as
        ' 512+512+256+16+4 and 600 as 512+64+16+8.
        Assert.Equal("1300,600,5,4", lines(0))
        Assert.Equal(21, lines.Length)
        Dim widths() As Integer = {512, 512, 256, 16, 4}
        Dim heights() As Integer = {512, 64, 16, 8}
        For n As Integer = 0 To 19
            ' Tiles are numbered row by row, so n Mod 5 picks the column and n \ 5 the row.
            Assert.Equal("map" & n & ".bmp", lines(n + 1))
            Using tile As New Bitmap(Path.Combine(sDir, lines(n + 1)))
                Assert.Equal(widths(n Mod 5), tile.Width)
                Assert.Equal(heights(n \ 5), tile.Height)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub EachTileIsCutFromItsOwnOffset()
        Dim sDir As String = TempFolder()
        ' Columns 32, 8, 2 and rows 16, 4, 1.
        MakeBitmap(Path.Combine(sDir, "pic.bmp"), 42, 21)
        Using f As New ChopperForm()
            f.DropFile(Path.Combine(sDir, "pic.bmp"))
        End Using

        Dim xs() As Integer = {0, 32, 40}
        Dim ys() As Integer = {0, 16, 20}
        For n As Integer = 0 To 8
            Using tile As New Bitmap(Path.Combine(sDir, "pic" & n & ".bmp"))
                ' Tile 5 is column 2, row 1: it starts at (40, 16) and, being 2 by 4, ends at
                ' source pixel (41, 19).
                Assert.Equal(Shade(xs(n Mod 3), ys(n \ 3)).ToArgb(), tile.GetPixel(0, 0).ToArgb())
                Assert.Equal(Shade(xs(n Mod 3) + tile.Width - 1, ys(n \ 3) + tile.Height - 1).ToArgb(), tile.GetPixel(tile.Width - 1, tile.Height - 1).ToArgb())
            End Using
        Next
    End Sub

End Class
