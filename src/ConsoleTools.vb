' Holds color enums whose numbers are cast straight to System.ConsoleColor, a console-sizing
' routine that derives the window width from a generated string, and small helpers for a red
' status line and a separator. The color setters change only the foreground color.
Imports System.Console

Module ConsoleTools
#Region "Consts"
    ' Define color const values

    'Principale Farben
    Public Enum ConsoleColor
        black   = 0
        blue    = 1
        green   = 2
        cyan    = 3
        red     = 4
        purple  = 5
        yellow  = 6
        grey    = 7
        aqua    = 11
        pink    = 13
        white   = 15
    End Enum

    'Helle Farben
    Public Enum ConsoleColorHelf
        darkgray    = 8
        lightblue   = 9
        lightgreen  = 10
        lightcyan   = 11
        lightred    = 12
        lightpurple = 13
        lightyellow = 14
        white       = 15
    End Enum
#End Region

#Region "Kontrolle"
    ''' <summary>
    ''' The window gets the row count plus two rows.
    ''' </summary>
    Public Sub CalcConsoleSize(ByVal AnzahlStringsXAchse As Integer, ByVal AnzahlStringsYAchse As Integer)
        Dim Width As Integer = CheckStringLenght(AnzahlStringsXAchse, AnzahlStringsYAchse)
        ' The window must fit in the buffer, so a buffer that is too small grows first.
        Console.SetBufferSize(Math.Max(Console.BufferWidth, Width), Math.Max(Console.BufferHeight, AnzahlStringsYAchse + 2))
        Console.WindowWidth = Width

        Console.WindowHeight = AnzahlStringsYAchse + 2

        ' The buffer then shrinks to the window's size, so nothing scrolls.
        Console.BufferHeight = Console.WindowHeight
        Console.BufferWidth = Console.WindowWidth
    End Sub

    ''' <summary>
    ''' For each x it scans every y, keeping in nummer the last y at which the digit count of x*y
    ''' exceeded nummer, then appends x*nummer and a semicolon; the result is the string length
    ''' without the final semicolon. With 2 and 2 the string is "0;1;2;", so it returns 5.
    ''' </summary>
    Public Function CheckStringLenght(ByVal AnzahlStringsXAchse As Integer, ByVal AnzahlStringsYAchse As Integer) As Integer
        Dim controlLenghtString As String = ""
        Dim temp As String = ""
        Dim nummer As Integer

        For x = 0 To AnzahlStringsXAchse
            nummer = 0
            For y = 0 To AnzahlStringsYAchse
                temp = CType(x * y, String)
                If temp.Length > nummer Then nummer = y
            Next
            controlLenghtString = controlLenghtString + CType(x * nummer, String)
            controlLenghtString = controlLenghtString + ";"
        Next
        Return controlLenghtString.Length - 1
    End Function
#End Region

#Region "Kontrollanzeige"
    ''' <summary>
    ''' Leaves the color grey afterwards, whatever was set before.
    ''' </summary>
    Public Sub KontrolleAusgabe(ByVal Prefix As String, ByVal Meldung As String)
        SetConsoleColors(ConsoleColor.red)
        CliString.OverrideCurrentLine("[" & Prefix & "] " & Meldung)
        SetConsoleColors(ConsoleColor.grey)
    End Sub
#End Region

#Region "Separator"
    ''' <summary>
    ''' Always 118 dashes, independent of the current window width.
    ''' </summary>
    Public Sub DrawSeparator()
        Console.Write(New String("-", 118))
    End Sub
#End Region

#Region "Consolenfarben"
    Public Sub SetConsoleColors(ByVal Color As ConsoleColor)
        System.Console.ForegroundColor = CType(Color, System.ConsoleColor)
    End Sub

    Public Sub SetConsoleColors(ByVal Color As ConsoleColorHelf)
        System.Console.ForegroundColor = CType(Color, System.ConsoleColor)
    End Sub
#End Region

End Module
