''' <summary>
''' Checks the .bits file written beside a bitmap dropped on the EmpireBits form. MakeBits saves the
''' bitmap as land.bmp, drops it and loads land.bits, and each test then reads its layout in order:
''' width and height as Int32, one byte per pixel row by row, a region count, five Int32 per region,
''' then Booleans.
''' </summary>
Public Class EmpireBitsTests

    Private Shared ReadOnly Blue As Color = Color.FromArgb(0, 0, 255)

    Private Shared Function MakeBits(ByVal f As EmpireBitsForm, ByVal sDir As String, ByVal bm As Bitmap) As BinaryReader
        bm.Save(Path.Combine(sDir, "land.bmp"), Imaging.ImageFormat.Bmp)
        f.DropFile(Path.Combine(sDir, "land.bmp"))
        ' Reading the whole file into a MemoryStream leaves no handle open on land.bits.
        Return New BinaryReader(New MemoryStream(File.ReadAllBytes(Path.Combine(sDir, "land.bits"))))
    End Function

    <Fact>
    Public Sub DroppedBitmapBecomesBitsFileBesideIt()
        ' 40x20 gives 2x1 whole tiles. The left tile is red but for one black pixel, the right one
        ' is blue but for two green pixels.
        Dim bm As New Bitmap(40, 20)
        For y As Integer = 0 To 19
            For x As Integer = 0 To 39
                bm.SetPixel(x, y, If(x < 16 And y < 16, Color.Red, Blue))
            Next
        Next
        bm.SetPixel(0, 0, Color.Black)
        bm.SetPixel(22, 5, Color.Lime)
        bm.SetPixel(20, 2, Color.Lime)

        Dim r As BinaryReader
        Using f As New EmpireBitsForm()
            r = MakeBits(f, TempFolder(), bm)
        End Using
        Assert.Equal(40, r.ReadInt32())
        Assert.Equal(20, r.ReadInt32())
        Dim pixels() As Byte = r.ReadBytes(40 * 20)
        ' black, red, red, green, green, blue, blue
        Assert.Equal(New Byte() {255, 0, 0, 1, 1, 254, 254}, New Byte() {pixels(0), pixels(1), pixels(15 * 40 + 15), pixels(2 * 40 + 20), pixels(5 * 40 + 22), pixels(2 * 40 + 21), pixels(19 * 40 + 39)})

        Assert.Equal(2, r.ReadInt32())
        ' x, y, width - 1, height - 1, ARGB
        Assert.Equal({0, 0, 15, 15, Color.Red.ToArgb()}, {r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32()})
        ' Lime covers x 20 to 22 and y 2 to 5, so its bounds are written as 20, 2, 2, 3.
        Assert.Equal({20, 2, 2, 3, Color.Lime.ToArgb()}, {r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32()})

        ' Two Booleans follow the regions, True then False, and the stream must end right after
        ' them.
        Assert.True(r.ReadBoolean())
        Assert.False(r.ReadBoolean())
        Assert.Equal(r.BaseStream.Length, r.BaseStream.Position)
    End Sub

    <Fact>
    Public Sub SecondDropStartsItsOwnRegions()
        Dim lime As New Bitmap(16, 16)
        Graphics.FromImage(lime).Clear(Color.Lime)
        Dim red As New Bitmap(16, 16)
        Graphics.FromImage(red).Clear(Color.Red)
        Using f As New EmpireBitsForm()
            MakeBits(f, TempFolder(), lime)
            Dim r As BinaryReader = MakeBits(f, TempFolder(), red)
            ' Byte 8 is the first pixel after the two Int32 sizes; 0 there and a count of 1 show
            ' the lime region from the first drop is not kept.
            Assert.Equal(CByte(0), r.ReadBytes(8 + 16 * 16)(8))
            Assert.Equal(1, r.ReadInt32())
        End Using
    End Sub

    <Fact>
    Public Sub EveryColourGetsItsOwnRegion()
        ' 100 colours, one a pixel.
        Dim bm As New Bitmap(10, 10)
        For n As Integer = 0 To 99
            bm.SetPixel(n Mod 10, n \ 10, Color.FromArgb(n + 1, 0, 0))
        Next
        Using f As New EmpireBitsForm()
            Dim r As BinaryReader = MakeBits(f, TempFolder(), bm)
            ' Red values 1 to 100 each form a region numbered by first appearance, so the last
            ' pixel, (9, 9), holds 99.
            Assert.Equal(CByte(99), r.ReadBytes(8 + 100)(8 + 99))
            Assert.Equal(100, r.ReadInt32())
        End Using
    End Sub

End Class
