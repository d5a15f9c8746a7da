Imports System.IO
Imports System.Net
Imports wpi_lib
Imports Xunit

' Each test starts from a fresh database beside the library and a repository served on 127.0.0.1.
' The tests of one class run one at a time, as the console and the database are shared.
Public Class JobsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test object gets its own temporary folder holding the served repository and the apps
    ''' folder; Dispose deletes the whole tree.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateTempSubdirectory("wpi").FullName
    Private ReadOnly RepoDir As String = Path.Combine(Work, "repo")
    Private ReadOnly Apps As String = Path.Combine(Work, "apps")
    Private ReadOnly Server As New HttpListener
    Private ReadOnly Url As String
    Private ReadOnly Repos As repository.cli
    Private ReadOnly Pkgs As packages.cli
    ''' <summary>
    ''' When True, Serve sends file bodies without a Content-Length, to check downloads of unknown
    ''' length.
    ''' </summary>
    Private NoLength As Boolean

    Public Sub New()
        ' File.Delete does nothing when the file is absent, so the first test starts the same way
        ' as later ones.
        File.Delete(Path.Combine(Path.GetDirectoryName(GetType(db).Assembly.Location), "wpi.accdb"))
        Directory.CreateDirectory(Path.Combine(RepoDir, "pkgs"))
        Directory.CreateDirectory(Path.Combine(RepoDir, "hello"))
        Directory.CreateDirectory(Apps)
        ' The starting repo.xml lists hello at version 1.0 and setupper at 2.1, both for 64-bit
        ' only.
        WriteRepo("1", "0")
        ' The hello package file is named as its folder, so the archive's URL is found from the last part alone.
        File.WriteAllText(Path.Combine(RepoDir, "hello", "hello"), "<pckg type=""wpi"">" & vbLf & "<archive64>hello.7z</archive64>" & vbLf & "<directory>hello</directory>" & vbLf & "<addtopath>false</addtopath>" & vbLf & "</pckg>")
        ' The msi package points at the same test archive, and its setup step passes /quiet to
        ' setup.msi.
        File.WriteAllText(Path.Combine(RepoDir, "pkgs", "setup.xml"), "<pckg type=""msi"">" & vbLf & "<archive64>hello.7z</archive64>" & vbLf & "<setupfile64>setup.msi</setupfile64>" & vbLf & "<params>/quiet</params>" & vbLf & "</pckg>")
        ' One test archive is copied into both package folders, so both package types unpack the
        ' same hello.txt.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "data", "hello.7z"), Path.Combine(RepoDir, "pkgs", "hello.7z"))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "data", "hello.7z"), Path.Combine(RepoDir, "hello", "hello.7z"))

        ' Binding to port 0 lets the system choose a free port; the probe is stopped so that
        ' HttpListener can take that port.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Url = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Server.Prefixes.Add(Url & "/")
        Server.Start()
        ' Serve runs on a pool thread for the life of the test object; Server.Close in Dispose
        ' makes GetContext throw and ends its loop.
        Threading.Tasks.Task.Run(AddressOf Serve)

        Repos = New repository.cli(Apps)
        Pkgs = New packages.cli(Apps)
    End Sub

    Private Sub Serve()
        While Server.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = Server.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            ' The URL path maps onto RepoDir, so /hello/hello.7z reads RepoDir/hello/hello.7z; a
            ' path with no file gets 404, which the AddRepo test on /missing relies on.
            Dim FileName = Path.Combine(RepoDir, Context.Request.Url.AbsolutePath.TrimStart("/"c))
            If File.Exists(FileName) Then
                Dim Body = File.ReadAllBytes(FileName)
                If Not NoLength Then Context.Response.ContentLength64 = Body.Length
                Context.Response.OutputStream.Write(Body, 0, Body.Length)
            Else
                Context.Response.StatusCode = 404
            End If
            ' Closing the response sends it, so each request finishes before the loop waits for
            ' the next one.
            Context.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' Rewrites repo.xml with hello at the given version and Extra placed before hello's entry;
    ''' setupper always stays at 2.1.
    ''' </summary>
    Private Sub WriteRepo(Major As String, Minor As String, Optional Extra As String = "")
        File.WriteAllText(Path.Combine(RepoDir, "repo.xml"), "<repo>" & vbLf & "<name>testrepo</name>" & vbLf & Extra &
            "<pckg major=""" & Major & """ minor=""" & Minor & """ x32=""false"" x64=""true"" file=""hello/hello"">hello</pckg>" & vbLf &
            "<pckg major=""2"" minor=""1"" x32=""false"" x64=""true"" file=""pkgs/setup.xml"">setupper</pckg>" & vbLf & "</repo>")
    End Sub

    ' Runs a call with Input as the console's input and returns what it printed.
    Private Function Run(Job As Action, Optional Input As String = "") As String
        Dim Output As New StringWriter
        Dim OldOut = Console.Out
        ' Input supplies the answers to any prompts; Out is restored in Finally so that a failing
        ' call does not leave later output going into this writer.
        Console.SetIn(New StringReader(Input))
        Console.SetOut(Output)
        Try
            Job()
        Finally
            Console.SetOut(OldOut)
        End Try
        Return Output.ToString
    End Function

    ''' <summary>
    ''' Registers the served repo and loads its package list, ignoring what both calls print.
    ''' </summary>
    Private Sub AddAndUpdate()
        Run(Sub() Repos.AddRepo(Url))
        Run(AddressOf Repos.UpdateRepos)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Close()
        Directory.Delete(Work, True)
    End Sub

    <Fact>
    Public Sub AddRepoRecordsItOnceAndRefusesTheSameRepoAgain()
        ' The same URL is refused the second time; a path with no repo file gets a 404 from Serve,
        ' reported as a remote server error.
        Assert.Contains("Repo added.", Run(Sub() Repos.AddRepo(Url)))
        Assert.Contains("Duplicate entry detected.", Run(Sub() Repos.AddRepo(Url)))
        Assert.Contains("Remote server returned an error", Run(Sub() Repos.AddRepo(Url & "/missing")), StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub UpdateReposReplacesThePackagesOfEachRepo()
        ' The first repo.xml adds oldpkg, 32-bit only, ahead of hello.
        WriteRepo("1", "0", "<pckg major=""0"" minor=""9"" x32=""true"" x64=""false"" file=""pkgs/old.xml"">oldpkg</pckg>" & vbLf)
        AddAndUpdate()
        Assert.Contains("oldpkg", Run(AddressOf Pkgs.ListAvaliablePackages))
        ' Rewriting without Extra checks that UpdateRepos drops packages no longer listed instead
        ' of merging them.
        WriteRepo("1", "0")
        Assert.Contains("Package 'hello' added...", Run(AddressOf Repos.UpdateRepos))
        Dim Listed = Run(AddressOf Pkgs.ListAvaliablePackages)
        Assert.Contains("hello", Listed)
        Assert.DoesNotContain("oldpkg", Listed)

        ' A repo whose file fails to parse keeps its packages, and the repos after it are still read.
        Directory.CreateDirectory(Path.Combine(RepoDir, "two"))
        File.WriteAllText(Path.Combine(RepoDir, "two", "repo.xml"), "<repo>" & vbLf & "<name>tworepo</name>" & vbLf & "<pckg major=""1"" minor=""0"" x32=""true"" x64=""true"" file=""p.xml"">twopkg</pckg>" & vbLf & "</repo>")
        ' The second repo is served from the /two path of the same server.
        Run(Sub() Repos.AddRepo(Url & "/two"))
        ' The new entry splits its tag over two lines; after this update, hello and twopkg must
        ' both still be listed.
        WriteRepo("1", "0", "<pckg major=""3"" minor=""0""" & vbLf & "x32=""true"" x64=""true"" file=""pkgs/new.xml"">newpkg</pckg>" & vbLf)
        Run(AddressOf Repos.UpdateRepos)
        Listed = Run(AddressOf Pkgs.ListAvaliablePackages)
        Assert.Contains("hello", Listed)
        Assert.Contains("twopkg", Listed)
    End Sub

    <Fact>
    Public Sub ListReposShowsEachRepoOrListEmpty()
        Assert.Contains("List empty", Run(AddressOf Repos.ListRepos))
        Run(Sub() Repos.AddRepo(Url))
        ' The first column is the date and time in the form the database stub's now() function
        ' writes, followed by the repo name and its URL.
        Assert.Matches("\d{4}-\d\d-\d\d \d\d:\d\d:\d\d +testrepo +" & Text.RegularExpressions.Regex.Escape(Url), Run(AddressOf Repos.ListRepos))
    End Sub

    <Fact>
    Public Sub RemoveRepoKeepsItOnNoAndRemovesItAndItsPackagesOnYes()
        AddAndUpdate()
        ' Answering n at the confirmation must leave the repo listed.
        Run(Sub() Repos.RemoveRepo("testrepo"), "n")
        Assert.Contains("testrepo", Run(AddressOf Repos.ListRepos))
        Assert.Contains("Repo removed.", Run(Sub() Repos.RemoveRepo("testrepo"), "y"))
        Assert.Contains("List empty", Run(AddressOf Repos.ListRepos))
        ' Removing a repo also removes the packages it supplied.
        Assert.Contains("List empty", Run(AddressOf Pkgs.ListAvaliablePackages))
    End Sub

    <Fact>
    Public Sub ListAvaliablePackagesShowsRepoNameVersionAndArchitectures()
        Assert.Contains("List empty", Run(AddressOf Pkgs.ListAvaliablePackages))
        AddAndUpdate()
        ' Columns read repo, name, major 1, minor 0, then a blank 32-bit column and X for 64-bit,
        ' since hello is x32 false and x64 true.
        Assert.Matches("testrepo +hello +1 +0 +  +X", Run(AddressOf Pkgs.ListAvaliablePackages))
    End Sub

    <Fact>
    Public Sub InstallPackageExtractsAWpiPackageIntoTheAppsFolder()
        AddAndUpdate()
        ' An unknown name is refused, and declining the prompt must leave no hello folder in Apps.
        Assert.Contains("Package not found in repo", Run(Sub() Pkgs.InstallPackage("nosuch", "64")))
        Run(Sub() Pkgs.InstallPackage("hello", "64"), "n" & vbLf)
        Assert.False(Directory.Exists(Path.Combine(Apps, "hello")))
        Assert.Contains("Package 'hello' installed.", Run(Sub() Pkgs.InstallPackage("hello", "64"), "y" & vbLf))
        ' Trim allows for a line ending after the archive's text.
        Assert.Equal("hello world", File.ReadAllText(Path.Combine(Apps, "hello", "hello.txt")).Trim)
        ' A server may send the archive without telling its length.
        NoLength = True
        Assert.Contains("Package 'hello' installed.", Run(Sub() Pkgs.InstallPackage("hello", "64"), "y" & vbLf))
    End Sub

    <Fact>
    Public Sub ListInstalledPackagesShowsAnInstalledWpiPackage()
        AddAndUpdate()
        Assert.Contains("List empty", Run(AddressOf Pkgs.ListInstalledPackages))
        Run(Sub() Pkgs.InstallPackage("hello", "64"), "y" & vbLf)
        ' Installing the same package twice must still leave a single listed entry, counted by
        ' matches of 'hello' followed by its space.
        Run(Sub() Pkgs.InstallPackage("hello", "64"), "y" & vbLf)
        Dim Listed = Run(AddressOf Pkgs.ListInstalledPackages)
        Assert.Matches("hello +1 +0 +" & Text.RegularExpressions.Regex.Escape(Path.Combine(Apps, "hello")), Listed)
        Assert.Single(Text.RegularExpressions.Regex.Matches(Listed, "hello "))
    End Sub

    <Fact>
    Public Sub RemovePackageDeletesItsFolderAndRecord()
        AddAndUpdate()
        Run(Sub() Pkgs.InstallPackage("hello", "64"), "y" & vbLf)
        ' Declining keeps the folder; a third removal after the real one reports the package as
        ' not installed.
        Run(Sub() Pkgs.RemovePackage("hello"), "n")
        Assert.True(Directory.Exists(Path.Combine(Apps, "hello")))
        Assert.Contains("Package removed.", Run(Sub() Pkgs.RemovePackage("hello"), "y"))
        Assert.False(Directory.Exists(Path.Combine(Apps, "hello")))
        Assert.Contains("List empty", Run(AddressOf Pkgs.ListInstalledPackages))
        Assert.Contains("Package 'hello' is not installed.", Run(Sub() Pkgs.RemovePackage("hello"), "y"))
    End Sub

    <Fact>
    Public Sub UpdatePackagesInstallsTheNewVersionOfAnInstalledPackage()
        AddAndUpdate()
        Run(Sub() Pkgs.InstallPackage("hello", "64"), "y" & vbLf)
        ' With the installed version equal to the repo's, nothing needs updating; raising minor to
        ' 2 and updating the repos makes UpdatePackages offer hello again, and answering y
        ' installs 1.2.
        Assert.Contains("All packages are up to date.", Run(AddressOf Pkgs.UpdatePackages))
        WriteRepo("1", "2")
        Run(AddressOf Repos.UpdateRepos)
        Assert.Contains("Install pkg 'hello'?", Run(AddressOf Pkgs.UpdatePackages, "y" & vbLf))
        Assert.Matches("hello +1 +2 ", Run(AddressOf Pkgs.ListInstalledPackages))
    End Sub

    <Fact>
    Public Sub InstallPackageDownloadsAnMsiPackageAndTriesItsSetup()
        AddAndUpdate()
        ' Two answer lines are queued for the prompts of this install.
        Dim Printed = Run(Sub() Pkgs.InstallPackage("setupper", "64"), "y" & vbLf & "y" & vbLf)
        Assert.True(File.Exists(Path.Combine(Apps, "hello", "hello.txt")))
        ' The setup file is started through the shell, which needs Windows.
        Assert.Contains(Apps & "\setup.msi /quiet", Printed)
        Assert.Contains("List empty", Run(AddressOf Pkgs.ListInstalledPackages))
    End Sub
End Class
