' Moves the cursor between rows, centers text on the current row and shows a yellow prompt that
' waits for a key; centering and the prompt reuse OverrideCurrentLine, which blanks the row first.
Imports System.Console
Module Output
#Region "Newline"
    Public Sub GoNewRow()
        WriteLine()
        Console.CursorLeft = 0
    End Sub
    Public Sub GoOnRow(ByVal Offset As Integer)
        Console.CursorTop += Offset
    End Sub

    Public Sub GoOffRow(ByVal Offset As Integer)
        Console.CursorTop -= Offset
    End Sub

#End Region

#Region "Center"
    Public Sub CenterStr(ByVal line As String)
        ' Padding to half of width plus length puts the text's middle at the window's middle:
        ' width 80 and "Hello" give 42, so 37 spaces precede it.
        Dim wlinePadding As Integer = (Console.WindowWidth + line.Length) \ 2
        CliString.OverrideCurrentLine(line.PadLeft(wlinePadding))
    End Sub

    Public Sub CenterStr(ByVal Line As String, ByVal [Color] As ConsoleColor)
        Dim wlinePadding As Integer = (Console.WindowWidth + Line.Length) \ 2
        CliString.OverrideCurrentLine(Line.PadLeft(wlinePadding), [Color])
    End Sub

    Public Sub CenterWriteCursor()
        CliString.OverrideCurrentLine("", ConsoleColor.yellow)
        Write("-> ")
        ReadKey(True)
    End Sub

    Public Sub CenterWriteCursor(ByVal [String] As String)
        CliString.OverrideCurrentLine([String], ConsoleColor.yellow)
        Write("-> ")
        ReadKey(True)
    End Sub
#End Region

#Region "Position über Input"
    Public Function ArrayToString(ByVal arr As Array) As String
        Dim [String] As String = ""
        For Each item As Object In arr
            [String] += item & ";"
        Next
        ' Drops the trailing separator; an empty array returns an empty string, and {1, 2} gives
        ' "1;2".
        Return If([String] = "", [String], [String].Remove([String].Length - 1))
    End Function
#End Region
End Module
