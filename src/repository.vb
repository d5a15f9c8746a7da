''' <summary>
''' Keeps the list of package repositories in the local database and refreshes the table of offered
''' packages from each repository's repo.xml. AddRepo fetches &lt;url&gt;/repo.xml and inserts a
''' repo row for every line starting with &lt;name&gt;. RemoveRepo asks for confirmation, then
''' deletes the repo's pkga rows before the repo row itself. UpdateRepos walks every repo row, reads
''' each &lt;pckg line of that repo's repo.xml and rewrites its pkga rows, which packages.cli then
''' reads for listing and installing. Every method builds its own connection from the module-level
''' DbPath, and the constructor writes the shared _DefaultAppDirectory.
''' </summary>
Public Class repository
    Public Class cli
        ''' <summary>
        ''' Writes the module-level field rather than an instance field, so the most recently
        ''' constructed repository.cli or packages.cli sets the directory for both classes.
        ''' </summary>
        Public Sub New(Optional DefaultDirectory As String = "c:\wpi\apps")
            _DefaultAppDirectory = DefaultDirectory
        End Sub


        ''' <summary>
        ''' Three gated stages run in order: build the request, get the response, read lines. A
        ''' failure at any stage prints the message in red and returns before anything is written to
        ''' the database.
        ''' </summary>
        Public Sub AddRepo(RepoUrl As String)

            'contact repo
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
            Console.WriteLine("Probing repo '" & RepoUrl & "'...")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

            Dim cr As System.Net.WebRequest
            Dim crs As System.Net.WebResponse
            Dim cre As Boolean = False
            Dim rre As Boolean = False
            Try
                ' The file name is appended by plain concatenation, so a base "X" requests
                ' "X/repo.xml" and a base "X/" requests "X//repo.xml".
                cr = System.Net.WebRequest.Create(RepoUrl & "/repo.xml")
                cre = True
            Catch ex As Exception
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                Console.WriteLine(ex.Message)
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                Exit Sub
            End Try

            If cre Then

                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                Console.WriteLine("Repo config file present.")
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

                'reading
                Try
                    ' Only WebException is handled here; any other exception from GetResponse
                    ' leaves the method unhandled.
                    crs = cr.GetResponse
                    rre = True
                Catch ex As System.Net.WebException
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                    Console.WriteLine(ex.Message)
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                    Exit Sub
                End Try
            End If

            If rre Then

                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                Console.WriteLine("Reading config file...")
                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

                Dim cs As IO.StreamReader
                Try
                    cs = New IO.StreamReader(crs.GetResponseStream)

                    Dim ln As String
                    ' Lines are matched by their trimmed, lower-cased start, so each element must
                    ' begin its own line; "  <Name>Main</Name>" matches, while a <name> following
                    ' other text on the same line does not.
                    Do Until cs.EndOfStream

                        ln = cs.ReadLine
                        Select Case True
                            ' Every matching line inserts a row, so a repo.xml with two <name>
                            ' lines adds the same URL twice under two names.
                            Case ln.Trim.ToLower.StartsWith("<name>")
                                Dim dbSql As New db
                                Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}
                                ' Doubling single quotes keeps a name such as it's inside the SQL
                                ' string literal; now() is evaluated by the database when the row
                                ' is inserted.
                                dbSql.SetData(dbcon, "insert into repo (reponame,repourl,dateadded) values('" & Replace(XmlTools.GetXmlElem(ln.Trim), "'", "''") & "','" & Replace(RepoUrl, "'", "''") & "',now())")

                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                                Console.WriteLine("Repo added.")
                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                            Case Else

                        End Select
                    Loop
                Catch ex As Exception
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                    Console.WriteLine(ex.Message)
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                    Exit Sub
                Finally
                    ' The Finally runs even after the Catch's Exit Sub, so the response is closed
                    ' on both paths.
                    crs.Close()
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Console.Read returns the code of the first character typed; Chr turns it back into a
        ''' character, so only y or Y continues, and any other key returns without touching the
        ''' database.
        ''' </summary>
        Public Sub RemoveRepo(RepoName As String)
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.yellow)
            Console.Write("Remove repo '" & RepoName & "'? This will prevent app updates. [Y/N] ")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
            Dim RS As String = Console.Read

            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
            If LCase(Chr(RS)) <> "y" Then Exit Sub

            Dim dbSql As New db
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}
            Console.WriteLine("Removing packages from '" & RepoName & "'...")
            ' Packages go first because the subquery finds the repo id by name; deleting the repo
            ' row first would make the subquery empty and leave its pkga rows behind.
            dbSql.SetData(dbcon, "delete from pkga where id_repo=(select id from repo where repo.reponame='" & Replace(RepoName, "'", "''") & "')")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
            Console.WriteLine("Repo packages removed.")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
            Console.WriteLine("Removing repo '" & RepoName & "'...")
            ' Removal is by name, so every repo row sharing that name is deleted.
            dbSql.SetData(dbcon, "delete from repo where reponame='" & Replace(RepoName, "'", "''") & "'")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
            Console.WriteLine("Repo removed.")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

        End Sub

        ''' <summary>
        ''' One failing repo does not stop the run: every error path inside the loop prints and uses
        ''' Continue While to move to the next repo row.
        ''' </summary>
        Public Sub UpdateRepos()

            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
            Console.WriteLine("Probing repos for avaliable packages...")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

            Dim dbSql As New db
            Dim dbdr As OleDb.OleDbDataReader
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}

            ' Rows come in name order, which is the order the probing messages appear in.
            dbdr = dbSql.GetDataReader(dbcon, "select * from repo order by reponame")
            If Not IsNothing(dbdr) Then
                If dbdr.HasRows Then
                    While dbdr.Read
                        Console.WriteLine("Probing " & dbdr("reponame").ToString)

                        Dim cfe As Boolean = False
                        Dim wre As Boolean = False

                        'test request
                        Dim cf As Net.WebRequest
                        Dim cis As Net.WebResponse
                        Try
                            cf = Net.WebRequest.Create(dbdr("repourl").ToString & "/repo.xml")
                            cfe = True
                        Catch ex As Exception
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                            Console.WriteLine(ex.Message)
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                            ' Continue While skips the rest of this repo, including the package
                            ' rewrite, so its existing pkga rows stay as they were.
                            Continue While
                        End Try
                        If cfe Then

                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                            Console.WriteLine("Repo config file present.")
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

                            'reading
                            Try
                                ' As in AddRepo, only WebException is caught here.
                                cis = cf.GetResponse
                                wre = True
                            Catch ex As Net.WebException
                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                                Console.WriteLine(ex.Message)
                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                                Continue While
                            End Try
                        End If

                        If wre Then

                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                            Console.WriteLine("Reading config file...")
                            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

                            Dim cs As IO.StreamReader
                            Try
                                cs = New IO.StreamReader(cis.GetResponseStream)
                                ' A new connection object is built for the delete and inserts,
                                ' leaving the one given to GetDataReader for the outer reader that
                                ' is still being read.
                                dbcon = New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}

                                ' The whole file is read first, so a file that fails to parse leaves the old packages.
                                Dim pckgs As New List(Of Object())
                                Dim ln As String
                                Do Until cs.EndOfStream
                                    ln = cs.ReadLine
                                    Select Case True
                                        ' The trailing space in "<pckg " means a line such as
                                        ' "<pckgs>" is ignored.
                                        Case ln.Trim.ToLower.StartsWith("<pckg ") 'pkg type
                                            ' The array order must match the seven columns of the
                                            ' insert below: repo id, name, major, minor, x32, x64,
                                            ' file URL. With repourl "R" and file "a.xml", the
                                            ' stored file is "R/a.xml". CBool accepts text such as
                                            ' true or 1; text it cannot convert throws and sends
                                            ' control to the Catch before any delete runs.
                                            pckgs.Add({dbdr("id"), XmlTools.GetXmlElem(ln.Trim), XmlTools.GetXmlAttrib(ln.Trim, "major"), XmlTools.GetXmlAttrib(ln.Trim, "minor"), CBool(XmlTools.GetXmlAttrib(ln.Trim, "x32")), CBool(XmlTools.GetXmlAttrib(ln.Trim, "x64")), dbdr("repourl").ToString & "/" & XmlTools.GetXmlAttrib(ln.Trim, "file")})
                                    End Select
                                Loop

                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                                Console.WriteLine("Removing packages from repo...")
                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                                ' The delete is limited to this repo's id, so packages from other
                                ' repos are untouched.
                                dbSql.SetData(dbcon, "delete from pkga where id_repo=" & dbdr("id").ToString & "")

                                For Each pckg In pckgs
                                    ' Each array's values go with the seven ? placeholders in the
                                    ' order they were added above.
                                    dbSql.SetData(dbcon, "insert into pkga (id_repo,pkgname,pkgmajor,pkgminor,pkg32,pkg64,pkgfile) values(?,?,?,?,?,?,?)", pckg)
                                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.aqua)
                                    ' The second array element is the package name.
                                    Console.WriteLine("Package '" & pckg(1) & "' added...")
                                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                                Next
                            Catch ex As Exception
                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.red)
                                Console.WriteLine(ex.Message)
                                ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                                Continue While
                            Finally
                                ' Closing in Finally also covers the Continue While in the Catch.
                                cis.Close()
                            End Try

                        End If
                    End While
                Else
                    Console.WriteLine("List empty")
                End If
                ' The reader is closed only after every repo has been processed, since the loop
                ' reads from it the whole time.
                dbdr.Close()
            Else
                Console.WriteLine("Error fetching list")
            End If
        End Sub

        ''' <summary>
        ''' Same query and ordering as UpdateRepos, printed as a table instead.
        ''' </summary>
        Public Sub ListRepos()
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.yellow)
            Console.WriteLine("Repo list:")
            ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)

            Dim dbSql As New db
            Dim dbdr As OleDb.OleDbDataReader
            Dim dbcon As New OleDb.OleDbConnection With {.ConnectionString = dbSql.CS(DbPath)}

            dbdr = dbSql.GetDataReader(dbcon, "select * from repo order by reponame")
            If Not IsNothing(dbdr) Then
                If dbdr.HasRows Then
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.white)
                    ' {0,-20} left-aligns in a 20-character column; a longer value is not cut and
                    ' pushes the next column to the right.
                    Console.Write("{0,-20}", "Date added")
                    Console.Write("{0,-25}", "Repo name")
                    Console.WriteLine("Repo URL")
                    ConsoleTools.SetConsoleColors(ConsoleTools.ConsoleColor.grey)
                    While dbdr.Read
                        Console.Write("{0,-20}", dbdr("dateadded").ToString)
                        Console.Write("{0,-25}", dbdr("reponame").ToString)
                        Console.WriteLine(dbdr("repourl").ToString)
                    End While
                Else
                    Console.WriteLine("List empty")
                End If
                dbdr.Close()
            Else
                Console.WriteLine("Error fetching list")
            End If
        End Sub

    End Class

    Public Class gui
    End Class
End Class
