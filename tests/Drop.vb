' Raises a file drop on each program's own Form1, as Windows Forms does when a file is dropped.
Module Drop
    Function FileDrop(ByVal sPath As String) As DragEventArgs
        Dim data As New DataObject(DataFormats.FileDrop, New String() {sPath})
        Return New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
    End Function

    Function TempFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function
End Module

Class ChopperForm
    Inherits chopper.Form1

    Sub DropFile(ByVal sPath As String)
        OnDragDrop(FileDrop(sPath))
    End Sub
End Class

Class EmpireBitsForm
    Inherits EmpireBits.Form1

    Sub DropFile(ByVal sPath As String)
        OnDragDrop(FileDrop(sPath))
    End Sub
End Class
