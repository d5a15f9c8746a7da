' Downloads a URL into tmp.7z in the app directory, deleting any earlier copy, while showing
' progress on console rows 0 to 3. DL keeps the request, response and file stream in module fields
' and reads 4096-byte chunks until a read returns 0. After each read it calls PB to redraw the bar
' and a size, speed and count line. A failure creating the request or the file is printed and ends
' DL.
Imports System.IO
Imports System.Net

Module DownloadTools
    Private objWebRequest As HttpWebRequest
    Private objWebResponse As HttpWebResponse
    Private objFileStream As FileStream

    Dim lonLength As Long = 0
    Public Sub DL(ByVal URL As String)
        CliProgresBar.DrawProgresBar()
        If IO.File.Exists(PublicVariables._DefaultAppDirectory & "\tmp.7z") Then IO.File.Delete(PublicVariables._DefaultAppDirectory & "\tmp.7z")
        Try
            objWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            objWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Exit Sub
        End Try

        lonLength = objWebResponse.ContentLength

        Try
            objFileStream = New FileStream(PublicVariables._DefaultAppDirectory & "\tmp.7z", FileMode.Create)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            objWebResponse.Close()
            Exit Sub

        End Try


        Dim dtimer As New Stopwatch
        Dim ReadNumber As Long, counter As Integer
        ' Stays -1 until the first 100 chunks have been timed.
        Dim kbs As Double = -1
        Do
            dtimer.Start()

            Dim bytreceive(4096 - 1) As Byte
            Dim intnumread As Integer = objWebResponse.GetResponseStream.Read(bytreceive, 0, bytreceive.Length)
            ReadNumber += intnumread
            ' "/" gives a Double, so 2048 of 8192 bytes shows 25. A server that tells no length
            ' (ContentLength -1), or a length of 0, leaves the bar at 0.
            Dim percnt = If(lonLength > 0, CShort((ReadNumber * 100) / lonLength), 0)
            PB(percnt, kbs, lonLength, ReadNumber)
            ' Checked after PB so the final count is still drawn, and the empty read writes
            ' nothing.
            If intnumread = 0 Then Exit Do
            objFileStream.Write(bytreceive, 0, intnumread)
            dtimer.Stop()

            counter += 1


            If counter >= 100 Then
                ' Counts full 4096-byte buffers: 100 chunks in 2000 ms give 409600 / 2 = 204800
                ' bytes/s, which PB shows as 200 kb/s.
                kbs = bytreceive.Length * counter / (dtimer.ElapsedMilliseconds / 1000)
                dtimer.Reset()
                counter = 0
            End If
        Loop

        objWebResponse.GetResponseStream.Close()
        objFileStream.Close()

        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
        ' Leaves the cursor below the stats row so later output does not overwrite the bar.
        Console.SetCursorPosition(0, 4)

    End Sub
    ''' <summary>
    ''' Each field is padded to 25 columns, so shorter text also blanks what a longer earlier draw
    ''' left behind.
    ''' </summary>
    Private Sub PB(ByVal percent As Integer, ByVal speed As Double, ByVal len As Long, ByVal ReadNumber As Long)
        CliProgresBar.UpdateProgresBar(percent, ConsoleTools.ConsoleColor.red)
        Console.SetCursorPosition(0, 3)
        Console.Write("{0,-25}", "Size: " & Math.Round(len / 1024) & " kb")
        Console.Write("{0,-25}", "Speed: " & Math.Round(speed / 1024) & " kb/s")
        Console.Write("{0,-25}", "Read Number: " & ReadNumber)
    End Sub

End Module
