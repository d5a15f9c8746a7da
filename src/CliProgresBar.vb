''' <summary>
''' Draws a three-row box at the top of the console and fills its middle row with shaded blocks for
''' a percentage, writing from column 1 without clearing earlier blocks.
''' </summary>
Module CliProgresBar

    Public Sub DrawProgresBar()
        Console.SetCursorPosition(0, 0)
        Console.Write("┌")
        Console.Write(New String("─"c, Console.WindowWidth - 2))
        Console.Write("┐")
        Console.SetCursorPosition(0, 1)
        Console.Write("│")
        Console.SetCursorPosition(Console.WindowWidth - 1, 1)
        Console.Write("│")
        Console.SetCursorPosition(0, 2)
        Console.Write("└")
        Console.Write(New String("─"c, Console.WindowWidth - 2))
        Console.Write("┘")
    End Sub

    Public Sub UpdateProgresBar(ByVal Percent As Integer, ByVal clr As ConsoleTools.ConsoleColor)
        ConsoleTools.SetConsoleColors(clr)
        Console.SetCursorPosition(1, 1)
        ' The two border columns are left out: at 80 columns, 50 percent gives 0.5 × 78 = 39
        ' blocks.
        Dim Blocks As Integer = Convert.ToInt32(Percent / 100 * (Console.WindowWidth - 2))
        Console.Write(New String("▒"c, Blocks))

    End Sub

End Module
