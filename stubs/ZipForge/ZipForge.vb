' Stand-in for ComponentAce ZipForge, which no registry serves: only the members that VtaWeb.vb
' calls, extracting with System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Namespace ComponentAce.Compression.ZipForge

    Public Class ZipForge
        Public Property FileName As String
        Public Property BaseDir As String
        Private archive As ZipArchive

        Public Sub OpenArchive(ByVal mode As FileMode)
            archive = New ZipArchive(New FileStream(FileName, mode, FileAccess.Read), ZipArchiveMode.Read)
        End Sub

        ''' <summary>
        ''' Writes each entry whose name fits the mask under BaseDir, keeping the archive's folders.
        ''' </summary>
        Public Sub ExtractFiles(ByVal mask As String)
            For Each entry As ZipArchiveEntry In archive.Entries
                If entry.Name <> "" AndAlso entry.Name Like mask Then
                    Dim target As String = Path.Combine(BaseDir, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    entry.ExtractToFile(target, True)
                End If
            Next
        End Sub

        Public Sub CloseArchive()
            If archive IsNot Nothing Then archive.Dispose()
            archive = Nothing
        End Sub
    End Class

End Namespace
