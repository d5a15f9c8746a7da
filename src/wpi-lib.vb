''' <summary>
''' Lists, installs, updates and removes packages using two tables: pkga, the packages offered by
''' repositories and filled by repository.cli.UpdateRepos, and pkgi, the packages installed here.
''' InstallPackage looks up a package's file URL in pkga, reads settings from that file's lines,
''' then either runs InstallSetup for exe and msi types or, for the wpi type, extracts the archive
''' into the apps directory and records a pkgi row. UpdatePackages passes every installed package
''' whose version differs from an offered one back into InstallPackage. RemovePackage deletes the
''' recorded directory and the pkgi row. Shared state lives in PublicVariables: the constructor
''' writes _DefaultAppDirectory, and DbPath points at the database beside the executable.
''' </summary>
Public Class packages
    Public Class cli
        ''' <summary>
        ''' Writes the same module-level field as repository.cli, so whichever cli object was built
        ''' last decides the directory for both.
        ''' </summary>
        Public Sub New(Optional DefaultDirectory As String = "c:\wpi\apps")
            _DefaultAppDirectory = DefaultDirectory
        End Sub


        ''' <summary>
        ''' Nothing is installed without confirmation, because InstallPackage prompts for each
        ''' package in turn.
        ''' </summary>
        Public Sub UpdatePackages()
            Console.WriteLine("UPDATE ALL PACKAGES")
            Dim dbSql As New db
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}
            ' A package is listed when its major or its minor differs from any offered row with
            ' the same name; installed 1/2 against offered 1/3 qualifies. Distinct keeps a name
            ' that several repos offer from being reinstalled several times.
            Dim dbdr As OleDb.OleDbDataReader = dbSql.GetDataReader(dbcon, "select distinct pkgi.pname from pkgi inner join pkga on pkga.pkgname=pkgi.pname where pkga.pkgmajor<>pkgi.major or pkga.pkgminor<>pkgi.minor")
            If IsNothing(dbdr) Then
                Console.WriteLine("Error fetching list")
            ElseIf Not dbdr.HasRows Then
                Console.WriteLine("All packages are up to date.")
            Else
                While dbdr.Read
                    ' The architecture follows the running process, not the OS: a 64-bit process
                    ' passes "64", which InstallPackage appends to the <archive and <setupfile tag
                    ' names.
                    InstallPackage(dbdr("pname").ToString, If(Environment.Is64BitProcess, "64", "32"))
                End While
            End If
            ' Close is guarded because the reader may be Nothing when the error branch ran.
            If Not IsNothing(dbdr) Then dbdr.Close()
        End Sub

        Public Sub ListAvaliablePackages()
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.yellow)
            Console.WriteLine("Avaliable packages list:")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

            Dim dbSql As New db
            Dim dbdr As OleDb.OleDbDataReader
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}

            ' The subquery adds the offering repo's name to each row under the alias repo, which
            ' the loop prints first.
            dbdr = dbSql.GetDataReader(dbcon, "select *, (select reponame from repo where repo.id=pkga.id_repo) as repo from pkga order by pkgname")
            If Not IsNothing(dbdr) Then
                If dbdr.HasRows Then
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.white)
                    Console.Write("{0,-25}", "Repo name")
                    Console.Write("{0,-25}", "Pkg name")
                    Console.Write("{0,-6}", "Major")
                    Console.Write("{0,-6}", "Minor")
                    Console.Write("{0,-4}", "x32")
                    Console.WriteLine("{0,-4}", "x64")
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                    While dbdr.Read
                        Console.Write("{0,-25}", dbdr("repo").ToString)
                        Console.Write("{0,-25}", dbdr("pkgname").ToString)
                        Console.Write("{0,-6}", dbdr("pkgmajor").ToString)
                        Console.Write("{0,-6}", dbdr("pkgminor").ToString)
                        ' The column text, such as True or False, is converted to Boolean by the
                        ' If, so the X marks whether that architecture is offered.
                        If dbdr("pkg32").ToString Then Console.Write("{0,-4}", " X ") Else Console.Write("{0,-4}", " ")
                        If dbdr("pkg64").ToString Then Console.WriteLine("{0,-4}", " X ") Else Console.WriteLine("{0,-4}", " ")
                    End While
                Else
                    Console.WriteLine("List empty")
                End If
                dbdr.Close()
            Else
                Console.WriteLine("Error fetching list")
            End If
        End Sub

        Public Sub ListInstalledPackages()
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.yellow)
            Console.WriteLine("Installed packages list:")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

            Dim dbSql As New db
            Dim dbdr As OleDb.OleDbDataReader
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}

            ' Rows come from pkgi only, so packages installed through InstallSetup never appear
            ' here.
            dbdr = dbSql.GetDataReader(dbcon, "select * from pkgi order by pname")
            If Not IsNothing(dbdr) Then
                If dbdr.HasRows Then
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.white)
                    Console.Write("{0,-20}", "Date added")
                    Console.Write("{0,-25}", "Pkg name")
                    Console.Write("{0,-6}", "Major")
                    Console.Write("{0,-6}", "Minor")
                    Console.WriteLine("Path")
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                    While dbdr.Read
                        Console.Write("{0,-20}", dbdr("dateadded").ToString)
                        Console.Write("{0,-25}", dbdr("pname").ToString)
                        Console.Write("{0,-6}", dbdr("major").ToString)
                        Console.Write("{0,-6}", dbdr("minor").ToString)
                        Console.WriteLine(dbdr("path").ToString)
                    End While
                Else
                    Console.WriteLine("List empty")
                End If
                dbdr.Close()
            Else
                Console.WriteLine("Error fetching list")
            End If
        End Sub

        ''' <summary>
        ''' Order: look up pkga, confirm, fetch the package file, collect its settings, then branch
        ''' on the type. Each failure before the branch prints and returns; the pkgi table is
        ''' written only in the wpi branch.
        ''' </summary>
        Public Sub InstallPackage(PackageName As String, Arch As String)
            Dim pkgf As String = ""
            Dim pkgmajor, pkgminor As String
            Dim dbSql As New db
            Dim dbdr As OleDb.OleDbDataReader
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}

            ' The loop keeps the last row read, so when several repos offer the same name, the
            ' file URL and version come from whichever row the unordered query returns last.
            dbdr = dbSql.GetDataReader(dbcon, "select * from pkga where pkgname='" & Replace(PackageName, "'", "''") & "'")
            If Not IsNothing(dbdr) Then
                If dbdr.HasRows Then
                    While dbdr.Read
                        pkgf = dbdr("pkgfile").ToString.Trim
                        pkgmajor = dbdr("pkgmajor").ToString
                        pkgminor = dbdr("pkgminor").ToString
                    End While
                Else
                    Console.WriteLine("Package not found in repo. Check Package name or update repos.")
                End If
                dbdr.Close()
            Else
                Console.WriteLine("Error fetching list")
            End If

            ' pkgf stays empty when the package was not found or the query failed, which leads
            ' straight to "Exiting.".
            If pkgf <> "" Then

                'ask if package wants to be installed
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.yellow)
                Console.Write("Install pkg '" & PackageName & "'? [Y/N] ")
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                ' ReadLine takes the whole line, so only y or Y proceeds; "yes" declines.
                Dim RS As String = Console.ReadLine
                If RS.ToLower <> "y" Then
                    Exit Sub
                End If

                Dim cfe As Boolean = False
                Dim wre As Boolean = False

                'test request
                Dim cf As Net.WebRequest
                Dim cis As Net.WebResponse
                Try
                    cf = Net.WebRequest.Create(pkgf)
                    cfe = True
                Catch ex As Exception
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                    Console.WriteLine(ex.Message)
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                    Exit Sub
                End Try
                If cfe Then

                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                    Console.WriteLine("Package config file present.")
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

                    'reading
                    Try
                        ' Only WebException is handled; other exceptions from GetResponse leave
                        ' the method.
                        cis = cf.GetResponse
                        wre = True
                    Catch ex As Net.WebException
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                        Console.WriteLine(ex.Message)
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                        Exit Sub
                    End Try
                End If

                ' These settings are set only when a matching line appears; any tag missing from
                ' the file leaves its variable Nothing, and addpath False.
                Dim addpath As Boolean = False
                Dim pckg_type As String
                Dim pckg_archive As String
                Dim pckg_setupfile As String
                Dim pckg_setupparams As String
                Dim pckg_targetdir As String

                If wre Then

                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                    Console.WriteLine("Reading package install file...")
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

                    Dim cs As IO.StreamReader
                    Try
                        cs = New IO.StreamReader(cis.GetResponseStream)
                        Dim dbcon2 As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)

                        Dim ln As String
                        Do Until cs.EndOfStream
                            ln = cs.ReadLine
                            ' Select Case True takes the first case that holds, and each line sets
                            ' at most one setting; a later line with the same tag overwrites an
                            ' earlier one.
                            Select Case True
                                Case ln.Trim.ToLower.StartsWith("<pckg ") 'pkg type
                                    pckg_type = XmlTools.GetXmlAttrib(ln.Trim, "type")
                                ' The line is lower-cased and Arch is digits, so "<Archive64>"
                                ' matches when Arch is "64", while the other architecture's tag is
                                ' skipped.
                                Case ln.Trim.ToLower.StartsWith("<archive" & Arch)
                                    pckg_archive = XmlTools.GetXmlElem(ln.Trim)
                                Case ln.Trim.ToLower.StartsWith("<setupfile" & Arch)
                                    pckg_setupfile = XmlTools.GetXmlElem(ln.Trim)
                                Case ln.Trim.ToLower.StartsWith("<params")
                                    pckg_setupparams = XmlTools.GetXmlElem(ln.Trim)
                                Case ln.Trim.ToLower.StartsWith("<directory")
                                    pckg_targetdir = XmlTools.GetXmlElem(ln.Trim)
                                Case ln.Trim.ToLower.StartsWith("<addtopath")
                                    ' The element text is converted to Boolean on assignment;
                                    ' "true" sets it, and text that cannot convert throws into the
                                    ' Catch below, which ends the install.
                                    addpath = XmlTools.GetXmlElem(ln.Trim)
                            End Select
                        Loop

                    Catch ex As Exception
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                        Console.WriteLine(ex.Message)
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                        Exit Sub
                    Finally
                        cis.Close()
                    End Try
                End If

                ' The type is compared exactly and case-sensitively; any other value, including
                ' Nothing, matches no case and the method ends without a message.
                Select Case pckg_type
                    Case "exe"
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.pink)
                        Console.WriteLine("Warning! Selected package is an executable inistallation. wApt will not be able to update the package.")
                        Console.WriteLine("This package will not be registered as 'Installed' by wAPT. It will show in 'Programs and Features' instead.")
                        Console.Write("Proceed? [Y/N] ")
                        ' Reuses the answer variable from the first prompt, and the same y-only
                        ' rule applies.
                        RS = Console.ReadLine
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                        If RS.ToLower <> "y" Then
                            Exit Sub
                        End If
                        InstallSetup(pkgf, pckg_archive, pckg_setupfile, pckg_setupparams)
                    Case "msi"
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.pink)
                        Console.WriteLine("Warning! Selected package is a Windows Installer package. wApt will not be able to update the package.")
                        Console.WriteLine("This package will not be registered as 'Installed' by wAPT. It will show in 'Programs and Features' instead.")
                        Console.Write("Proceed? [Y/N]")
                        RS = Console.ReadLine
                        ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                        If RS.ToLower <> "y" Then
                            Exit Sub
                        End If
                        InstallSetup(pkgf, pckg_archive, pckg_setupfile, pckg_setupparams)
                    Case "wpi"
                        ' The archive name is appended to what StringTools.StripFileFromUrl
                        ' returns for the package file URL; success is then judged solely by
                        ' tmp.7z existing in the apps directory.
                        DownloadTools.DL(StringTools.StripFileFromUrl(pkgf) & pckg_archive)
                        If IO.File.Exists(_DefaultAppDirectory & "\tmp.7z") Then

                            SevenZipTools.Extract(_DefaultAppDirectory & "\tmp.7z", _DefaultAppDirectory)
                            If addpath Then
                                Dim pv = Environment.GetEnvironmentVariable("Path")
                                ' AppPath with "bin" replaced gives the entry: "C:\x\bin" plus
                                ' target "tool" becomes "C:\x\apps\tool\;" placed before the
                                ' current Path. The current value is read from this process, but
                                ' the new value is written at machine level, which needs
                                ' administrative rights.
                                Environment.SetEnvironmentVariable("Path", AppPath.Replace("bin", "apps\") & pckg_targetdir & "\;" & pv, EnvironmentVariableTarget.Machine)
                            End If

                            dbcon = New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}
                            ' Deleting before inserting makes a reinstall or update replace the
                            ' earlier pkgi row instead of adding a second one.
                            dbSql.SetData(dbcon, "delete from pkgi where pname=?", PackageName)
                            ' The stored path is the apps directory combined with the package's
                            ' directory, the same path RemovePackage later deletes.
                            dbSql.SetData(dbcon, "insert into pkgi (pname,major,minor,path,dateadded) values(?,?,?,?,now())", PackageName, pkgmajor, pkgminor, IO.Path.Combine(_DefaultAppDirectory, pckg_targetdir))
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                            Console.WriteLine("Package '" & PackageName & "' installed.")
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

                            Try
                                ' tmp.7z is removed so the next install's existence check applies
                                ' to its own download; a failed delete is ignored.
                                IO.File.Delete(_DefaultAppDirectory & "\tmp.7z")
                            Catch ex As Exception
                            End Try
                        Else
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                            Console.WriteLine("Apparently, there was some kind of error downloading the file.")
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                        End If
                End Select
            Else
                Console.WriteLine("Exiting.")
            End If
        End Sub

        ''' <summary>
        ''' Downloads the archive beside the package file, extracts it into the apps folder and starts its setup file.
        ''' </summary>
        Private Sub InstallSetup(pkgf As String, pckg_archive As String, pckg_setupfile As String, pckg_setupparams As String)
            ' Same download and tmp.7z existence check as the wpi branch of InstallPackage.
            DownloadTools.DL(StringTools.StripFileFromUrl(pkgf) & pckg_archive)
            If IO.File.Exists(_DefaultAppDirectory & "\tmp.7z") Then

                SevenZipTools.Extract(_DefaultAppDirectory & "\tmp.7z", _DefaultAppDirectory)

                Try
                    ' The archive is removed as soon as it is extracted, before the setup runs.
                    IO.File.Delete(_DefaultAppDirectory & "\tmp.7z")
                Catch ex As Exception
                End Try

                Try

                    Dim XprocStartInfo As New ProcessStartInfo
                    ' The setup file name from the package file is taken relative to the apps
                    ' directory, so the archive must place it where that name points after
                    ' extraction.
                    XprocStartInfo.FileName = _DefaultAppDirectory & "\" & pckg_setupfile
                    XprocStartInfo.Arguments = pckg_setupparams
                    Console.WriteLine(_DefaultAppDirectory & "\" & pckg_setupfile & " " & pckg_setupparams)
                    ' Shell execution with a hidden window; WaitForExit blocks until the installer
                    ' process ends before its file is deleted.
                    XprocStartInfo.UseShellExecute = True
                    XprocStartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    Dim procinstall As Process
                    procinstall = Process.Start(XprocStartInfo)
                    procinstall.WaitForExit()

                    Try
                        ' Only the setup file is removed; anything else extracted with it stays in
                        ' the apps directory.
                        IO.File.Delete(_DefaultAppDirectory & "\" & pckg_setupfile)
                    Catch ex As Exception
                    End Try

                Catch ex As Exception
                    ' Any failure starting or waiting for the setup is printed, and the method
                    ' returns normally.
                    Console.WriteLine(ex.Message)
                End Try
            Else
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                Console.WriteLine("Apparently, there was some kind of error downloading the file.")
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
            End If
        End Sub

        ''' <summary>
        ''' Uses the same single-key confirmation as RemoveRepo, where only y or Y continues.
        ''' </summary>
        Public Sub RemovePackage(PackageName As String)
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.yellow)
            Console.Write("Remove pkg '" & PackageName & "'? [Y/N] ")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
            Dim RS As String = Console.Read

            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
            If LCase(Chr(RS)) <> "y" Then Exit Sub

            Console.WriteLine("Removing pkg '" & PackageName & "'")
            Dim dbSql As New db
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}
            ' The name is passed as a parameter, so quotes in it need no escaping here.
            Dim dbdr As OleDb.OleDbDataReader = dbSql.GetDataReader(dbcon, "select path from pkgi where pname=?", PackageName)
            If IsNothing(dbdr) Then
                Console.WriteLine("Error fetching list")
            ElseIf Not dbdr.Read Then
                Console.WriteLine("Package '" & PackageName & "' is not installed.")
            Else
                ' The recorded directory is deleted recursively; if it is already gone only the
                ' row is removed, and an exception from the delete leaves the method with the row
                ' still present.
                If IO.Directory.Exists(dbdr("path").ToString) Then IO.Directory.Delete(dbdr("path").ToString, True)
                ' A separate connection object is used for the delete while the reader from the
                ' first one is still open.
                dbcon = New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}
                dbSql.SetData(dbcon, "delete from pkgi where pname=?", PackageName)
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                Console.WriteLine("Package removed.")
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
            End If
            If Not IsNothing(dbdr) Then dbdr.Close()
        End Sub

    End Class
    Public Class gui
    End Class
End Class


''' <summary>
''' Fields shared by repository.cli and packages.cli.
''' </summary>
Module PublicVariables
    ''' <summary>
    ''' Stays Nothing until a cli object is constructed, so the install paths that use it need one
    ''' built first.
    ''' </summary>
    Public _DefaultAppDirectory As String
    ''' <summary>
    ''' Folder of the running assembly; InstallPackage replaces "bin" in it to build the Path entry.
    ''' </summary>
    Public AppPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    ''' <summary>
    ''' The database file is expected beside the executable, and every connection string in both
    ''' classes is built from this path.
    ''' </summary>
    Public DbPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\wpi.accdb"

End Module
