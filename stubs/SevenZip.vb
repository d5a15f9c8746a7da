' Stand-in for SevenZipSharp and the native Windows 7z library (neither can be had here): the
' members that wpi-lib calls, extracting .7z archives for real through SharpCompress.
Imports SharpCompress.Archives
Imports SharpCompress.Archives.SevenZip
Imports SharpCompress.Common

Namespace SevenZip

    Public Class SevenZipBase
        ' No native library is loaded here.
        Public Shared Sub SetLibraryPath(LibraryPath As String)
        End Sub
    End Class

    Public Class PercentDoneEventArgs
        Inherits EventArgs
        Public ReadOnly Property PercentDone As Byte

        Public Sub New(Percent As Byte)
            PercentDone = Percent
        End Sub
    End Class

    Public Class ProgressEventArgs
        Inherits PercentDoneEventArgs

        Public Sub New(Percent As Byte)
            MyBase.New(Percent)
        End Sub
    End Class

    Public Class SevenZipExtractor
        Inherits SevenZipBase
        Implements IDisposable
        Public Event Extracting As EventHandler(Of ProgressEventArgs)
        Public Event ExtractionFinished As EventHandler(Of EventArgs)
        Private ReadOnly ArchiveFile As String

        ' A file that is not a 7z archive throws here.
        Public Sub New(ArchiveFullName As String)
            SevenZipArchive.Open(ArchiveFullName, Nothing).Dispose()
            ArchiveFile = ArchiveFullName
        End Sub

        Public Sub ExtractArchive(Directory As String)
            Using Archive = SevenZipArchive.Open(ArchiveFile, Nothing)
                Dim Total As Long = Math.Max(Archive.TotalUncompressSize, 1)
                Dim Done As Long = 0
                Dim Options As New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True}
                For Each Entry In Archive.Entries
                    If Entry.IsDirectory Then
                        IO.Directory.CreateDirectory(IO.Path.Combine(Directory, Entry.Key))
                        Continue For
                    End If
                    Entry.WriteToDirectory(Directory, Options)
                    Done += Entry.Size
                    RaiseEvent Extracting(Me, New ProgressEventArgs(CByte(Done * 100 \ Total)))
                Next
            End Using
            RaiseEvent ExtractionFinished(Me, EventArgs.Empty)
        End Sub

        ' Each extraction opens and closes the archive itself: nothing is held to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
