' Rewrites console rows in place and fits text to a column width, all by writing through the
' console cursor. The row-rewriting methods share OverrideCurrentLine, and the previous-row
' variants move the cursor up, rewrite, then move it back down.
Imports System.Console

Module CliString
    ''' <summary>
    ''' Backspaces move to the line start, spaces blank the line up to its last column, where they
    ''' would wrap, and backspaces return again, so the new text starts over an emptied line.
    ''' </summary>
    Public Sub OverrideCurrentLine(ByVal str As String)
        Write(New String(vbBack, Console.WindowWidth + 2))
        Write(New String(" ", Console.WindowWidth - 1))

        Write(New String(vbBack, Console.WindowWidth + 2))
        Write(str)
    End Sub

    ''' <summary>
    ''' Same blanking as the plain overload, but the color set here stays in effect afterwards.
    ''' </summary>
    Public Sub OverrideCurrentLine(ByVal str As String, ByVal [Color] As ConsoleColor)
        SetConsoleColors([Color])
        Write(New String(vbBack, Console.WindowWidth + 2))
        Write(New String(" ", Console.WindowWidth - 1))

        Write(New String(vbBack, Console.WindowWidth + 2))
        Write(str)
    End Sub

    Public Sub OverridePreviousRow(ByVal str As String, ByVal [Color] As ConsoleColor)
        Console.CursorTop -= 1
        CliString.OverrideCurrentLine(str, [Color])

        Console.CursorTop += 1
    End Sub

    Public Sub OverridePreviousRow(ByVal str As String, ByVal Offset As Integer)
        Output.GoOffRow(Offset)
        CliString.OverrideCurrentLine(str)

        Output.GoOnRow(Offset)
    End Sub


    ''' <summary>
    ''' Writes spaces for the gap between Text and the longest element's text, then returns Text cut
    ''' to that width; with a longest element of 5, "hi" gets three spaces and "welcome" becomes
    ''' "welco". An empty array yields an empty string.
    ''' </summary>
    Public Function LenghtToConsoleLenght(ByVal Text As String, ByVal Array_ As Array) As String
        Dim Longest As Integer = 0

        For i = 0 To Array_.Length - 1
            If Array_(i).ToString.Length > Longest Then
                Longest = Array_(i).ToString.Length
            End If
        Next

        Dim Padding As Integer = Longest - Text.Length

        Write(New String(" ", Math.Max(Padding, 0)))

        If Text.Length > Longest Then
            Dim columns_ As Integer = Text.Length - Longest
            Text = Text.Remove(Text.Length - columns_, columns_)
        End If

        Return Text
    End Function

    ''' <summary>
    ''' Zero or negative counts write nothing.
    ''' </summary>
    Public Sub WriteLines(ByVal Lines As Integer)
        For i = 0 To Lines - 1
            WriteLine()
        Next
    End Sub
End Module
