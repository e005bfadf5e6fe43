''' <summary>
''' Converts a bitmap dropped on the form into a ".bits" file beside it. The drop handler strips the
''' extension and passes the base path to MakeTheBits. MakeTheBits scans each pixel once, writing a
''' byte code per pixel and growing one bounding box per distinct color in the shared regions array.
''' It then writes the region table and one flag per 16-by-16 tile.
''' </summary>
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Bounding box of every pixel of one color, with corners x,y and x2,y2 both inclusive.
    ''' </summary>
    Structure EmpireRegion
        Public x As Integer
        Public y As Integer
        Public x2 As Integer
        Public y2 As Integer
        Public col As Color
    End Structure
    ' One region for each pixel byte below the reserved 254 and 255.
    Public regions(253) As EmpireRegion
    ''' <summary>
    ''' Count of used entries in regions; a color's index is its order of first appearance, scanning
    ''' rows top to bottom.
    ''' </summary>
    Public regioncount As Integer

    <STAThread()> Public Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        regioncount = 0
    End Sub
    Private Sub MakeTheBits(ByVal sName As String)
        Dim bmpName As String
        Dim bmp As Object
        Dim fs As System.IO.FileStream
        Dim bw As System.IO.BinaryWriter
        Dim outfile As String

        Dim i, j As Integer
        Dim x, y As Integer
        Dim b As Byte
        Dim c As Color
        Dim regionindex As Integer
        Dim found As Boolean
        Dim rw, rh As Integer
        Dim bitarray(,) As Integer
        ' Only exact matches of opaque pure blue and opaque black get the reserved codes 254 and
        ' 255; they never form regions.
        Dim transparent As Color = Color.FromArgb(255, 0, 0, 255)
        Dim black As Color = Color.FromArgb(255, 0, 0, 0)


        ' Each dropped bitmap starts a new region list.
        regioncount = 0
        bmpName = sName & ".bmp"
        bmp = New Bitmap(bmpName)


        outfile = sName & ".bits"
        ' FileMode.Create overwrites any existing file of that name.
        fs = New System.IO.FileStream(outfile, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        bw = New System.IO.BinaryWriter(fs)

        ' Width and height go out as 4-byte Integers ahead of the pixel bytes.
        i = bmp.width
        bw.Write(i)

        i = bmp.height
        bw.Write(i)

        ' Tile counts round down: for a 40x20 image, rw=2 and rh=1. ReDim uses these as upper
        ' bounds, so partial-strip pixels (x 32-39, y 16-19) are tallied at index rw or rh but
        ' never written.
        rw = bmp.width \ 16
        rh = bmp.height \ 16
        ReDim bitarray(rw, rh)
        For j = 0 To bmp.height - 1
            For i = 0 To bmp.width - 1
                x = i \ 16
                y = j \ 16
                c = bmp.getpixel(i, j)
                ' A tile's tally drops by one per reserved pixel and rises by one per colored
                ' pixel.
                If (c.Equals(transparent)) Then
                    b = 254
                    bw.Write(b)
                    bitarray(x, y) -= 1
                ElseIf (c.Equals(black)) Then
                    b = 255
                    bw.Write(b)
                    bitarray(x, y) -= 1
                Else
                    found = False
                    regionindex = 0
                    bitarray(x, y) += 1
                    ' A matching region widens its box to include (i, j), and the pixel byte is
                    ' that region's index.
                    While (regionindex < regioncount)
                        If (regions(regionindex).col.Equals(c)) Then
                            found = True
                            If (i < regions(regionindex).x) Then
                                regions(regionindex).x = i

                            End If
                            If (i > regions(regionindex).x2) Then
                                regions(regionindex).x2 = i
                            End If
                            If (j < regions(regionindex).y) Then
                                regions(regionindex).y = j
                            End If
                            If (j > regions(regionindex).y2) Then
                                regions(regionindex).y2 = j
                            End If
                            b = regionindex
                            bw.Write(b)
                            Exit While
                        End If
                        regionindex += 1
                    End While
                    ' A new color opens a one-pixel box and takes the next index.
                    If (Not found) Then
                        regions(regioncount).col = c
                        regions(regioncount).x = i
                        regions(regioncount).y = j
                        regions(regioncount).x2 = i
                        regions(regioncount).y2 = j
                        b = regioncount
                        bw.Write(b)
                        regioncount += 1
                    End If
                End If
            Next
        Next
        regionindex = 0
        bw.Write(regioncount)
        While (regionindex < regioncount)
            bw.Write(regions(regionindex).x)
            bw.Write(regions(regionindex).y)
            ' Extents are written as x2-x and y2-y, so a one-pixel region writes 0, 0.
            bw.Write(regions(regionindex).x2 - regions(regionindex).x)
            bw.Write(regions(regionindex).y2 - regions(regionindex).y)
            bw.Write(regions(regionindex).col.ToArgb)
            regionindex += 1
        End While
        ' One Boolean byte per tile, row by row; true only when colored pixels outnumber reserved
        ' ones, so a tie writes false.
        For j = 0 To rh - 1
            For i = 0 To rw - 1
                If (bitarray(i, j) > 0) Then
                    bw.Write(True)
                Else
                    bw.Write(False)
                End If
            Next
        Next
        bw.Close()
        bmp.Dispose()
    End Sub

    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then

            Dim MyFiles As String() = e.Data.GetData(DataFormats.FileDrop)
            Dim sName As String

            ' Only the first dropped file is checked.
            If (System.IO.Path.GetExtension(MyFiles(0)) = ".bmp") Then
                sName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(MyFiles(0)), System.IO.Path.GetFileNameWithoutExtension(MyFiles(0)))
                MakeTheBits(sName)
            Else
                MessageBox.Show("Must use bitmap.", "Error", MessageBoxButtons.OK)
            End If
        End If

    End Sub

    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Copy lets file lists be dropped; other data leaves the effect unset.
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
End Class
