Public Class Form1

    <System.STAThread()> _
    Public Overloads Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Sub Chop(ByVal sName As String)
        Dim sFile As String
        Dim bm As Object

        Dim rChopRect As Rectangle
        Dim rDestRect As Rectangle

        sFile = sName & ".bmp"

        bm = New System.Drawing.Bitmap(sFile)
        Dim g As System.Drawing.Graphics

        sFile = sName & ".csv"
        Dim csvFile As New System.IO.StreamWriter(sFile)

        Dim nColumnsize As Collection = New Collection
        Dim nRowsize As Collection = New Collection

        rChopRect = New Rectangle
        rDestRect = New Rectangle

        Dim nChopWidth As Integer

        Dim nBlocks As Integer
        Dim nChopIdx As Integer
        Dim nSegmentSize As Integer
        Dim nChopHeight As Integer
        Dim sLine As String
        Dim nPartNo As Integer

        Dim nX, nY As Integer
        Dim i As Integer

        nChopWidth = bm.width
        nSegmentSize = 512

        'create the column widths
        While (nChopWidth > 0)
            ' Each pass takes as many tiles of the current size as fit, then halves the size, so
            ' every column is a power of two. Width 1300 gives 512, 512, 256, 16, 4. A width of 0
            ' gives no columns.
            nBlocks = nChopWidth \ nSegmentSize
            nChopIdx = 0
            While nChopIdx < nBlocks
                nColumnsize.Add(nSegmentSize)
                nChopIdx += 1
            End While
            nChopWidth -= (nSegmentSize * nBlocks)
            nSegmentSize = nSegmentSize \ 2
        End While

        'create the row heights
        nChopWidth = bm.height
        nSegmentSize = 512

        While (nChopWidth > 0)
            nBlocks = nChopWidth \ nSegmentSize
            nChopIdx = 0
            While nChopIdx < nBlocks
                nRowsize.Add(nSegmentSize)
                nChopIdx += 1
            End While
            nChopWidth -= (nSegmentSize * nBlocks)
            nSegmentSize = nSegmentSize \ 2
        End While

        'Write the meta data into the csv file
        'format of data (width,height,number of chopped square wide, number of chopped square high)
        sLine = bm.width & "," & bm.height & "," & nColumnsize.Count & "," & nRowsize.Count
        csvFile.WriteLine(sLine)
        nY = 0
        i = 1
        ' Collection items are indexed from 1.
        While i <= nRowsize.Count
            nChopHeight = nRowsize.Item(i)
            nChopIdx = 1
            nX = 0
            While nChopIdx <= nColumnsize.Count
                nChopWidth = nColumnsize.Item(nChopIdx)

                'create the new chopped buffer
                Dim nb As Object
                nb = New System.Drawing.Bitmap(nChopWidth, nChopHeight)

                'graphical drawing surface for the chopped buffer
                g = System.Drawing.Graphics.FromImage(nb)

                'the source position in the original image
                rChopRect.X = nX
                rChopRect.Y = nY
                rChopRect.Width = nChopWidth
                rChopRect.Height = nChopHeight

                'The position and size of the chopped buffer
                rDestRect.X = 0
                rDestRect.Y = 0
                rDestRect.Width = nChopWidth
                rDestRect.Height = nChopHeight

                'draw the image to the chopped buffer
                g.DrawImage(bm, rDestRect, rChopRect, System.Drawing.GraphicsUnit.Pixel)

                'determine the part itteration number
                nPartNo = (i - 1) * nColumnsize.Count + (nChopIdx - 1)

                'create the file name of the chopped image
                sFile = sName & nPartNo & ".bmp"

                'save the image
                nb.save(sFile)

                'write the chopped image's file name to the csv file
                sLine = System.IO.Path.GetFileName(sFile)
                csvFile.WriteLine(sLine)
                g.Dispose()
                nb.Dispose()
                nb = Nothing
                g = Nothing

                nChopIdx += 1
                ' The tile offset moves right by this column's width. It restarts at 0 on every
                ' row.
                nX += nChopWidth
            End While
            i += 1
            nY += nChopHeight
        End While
        csvFile.Close()
        bm.Dispose()

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files() As String
            files = e.Data.GetData(DataFormats.FileDrop)
            ' Only the first dropped file is used. The comparison is case-sensitive.
            If (System.IO.Path.GetExtension(files(0)) = ".bmp") Then
                Dim sName As String

                ' Chop opens the .bmp and writes the .csv and the tiles in the bitmap's own folder.
                sName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(files(0)), System.IO.Path.GetFileNameWithoutExtension(files(0)))
                Chop(sName)

            Else
                MessageBox.Show("Must use bitmap.", "Error", MessageBoxButtons.OK)

            End If
        End If
    End Sub

    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Without a Copy effect, DragDrop is never raised.
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

End Class
