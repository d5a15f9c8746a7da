' Extracts an archive with a progress bar: the bar is drawn first, and the extractor sits in a
' WithEvents field so its Extracting events fill the bar in green.
Imports System.Console
Imports SevenZip

Module SevenZipTools

    Public Sub Extract(ByVal Arch As String, ByVal Path As String)
        CliProgresBar.DrawProgresBar()
        ' The native library matches the process bitness and is loaded from AppPath.
        If Environment.Is64BitProcess Then SevenZipBase.SetLibraryPath(AppPath & "\7z64.dll") Else SevenZipBase.SetLibraryPath(AppPath & "\7z32.dll")
        Try
            SZ = New SevenZipExtractor(Arch)
        Catch ex As Exception
            WriteLine(ex.Message)
            Exit Sub
        End Try
        Try
            SZ.ExtractArchive(Path)
        Catch ex As Exception
            WriteLine(ex.Message)
            ' Finally still disposes, but the cursor move below is skipped.
            Exit Sub
        Finally
            SZ.Dispose()
        End Try
        SetCursorPosition(0, 4)
    End Sub

    Private WithEvents SZ As SevenZipExtractor

    Private Sub SZ_Extracting(ByVal sender As Object, ByVal e As ProgressEventArgs) Handles SZ.Extracting
        CliProgresBar.UpdateProgresBar(e.PercentDone, ConsoleColor.green)
    End Sub

    Private Sub SZ_ExtractionFinished(ByVal sender As Object, ByVal e As System.EventArgs) Handles SZ.ExtractionFinished
        SetConsoleColors(ConsoleColor.grey)

    End Sub
End Module
