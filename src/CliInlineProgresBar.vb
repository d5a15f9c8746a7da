' Draws a text progress bar and fills it as percentages arrive; DrawProgresBar must run first,
' because it sets the two shared columns that each UpdateProgresBar call reads and advances.
Imports System.Console

Module CliInlineProgresBar

    Private CursorOldLeft As Integer
    Private CursorMaxLeft As Integer


    Public Sub DrawProgresBar()
        Dim Lenght As Integer = (Console.WindowWidth - 3) \ 7
        Console.CursorTop += 2
        Console.CursorLeft = 1

        Write("0% ")
        Write(New String("#", Lenght))
        Write(" 100%")

        Console.CursorTop -= 1
        Console.CursorLeft = 1

        CursorOldLeft = Console.CursorLeft
        CursorMaxLeft = Lenght + CursorOldLeft
    End Sub

    Public Sub UpdateProgresBar(ByVal Percentage As Integer, ByVal [Color] As ConsoleColor)
        SetConsoleColors([Color])
        ' With CursorMaxLeft 12, 50 percent gives column 6; the loop starts where the previous
        ' call stopped.
        Dim TargetLeft As Integer = ((Percentage * CursorMaxLeft) \ 100)
        For i = CursorOldLeft To TargetLeft
            Write("|")

            Console.CursorLeft = i
            CursorOldLeft = i + 1
        Next
        SetConsoleColors(ConsoleColor.grey)
    End Sub

End Module
