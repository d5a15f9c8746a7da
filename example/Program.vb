' A short front end for wpi-lib: one verb a call. The apps folder comes from WPI_APPS.
Module Program
    Sub Main(args As String())
        Dim Apps As String = Environment.GetEnvironmentVariable("WPI_APPS")
        ' Both front ends get the same apps folder from WPI_APPS; when it is unset, each uses its
        ' parameterless constructor instead.
        Dim Repos = If(Apps Is Nothing, New wpi_lib.repository.cli(), New wpi_lib.repository.cli(Apps))
        Dim Pkgs = If(Apps Is Nothing, New wpi_lib.packages.cli(), New wpi_lib.packages.cli(Apps))
        ' No arguments makes the verb an empty string, which falls to the usage line; verbs that
        ' take arguments read them from args(1) and args(2) by position, so install expects the
        ' name before the architecture.
        Select Case If(args.Length > 0, args(0), "")
            Case "addrepo" : Repos.AddRepo(args(1))
            Case "removerepo" : Repos.RemoveRepo(args(1))
            Case "updaterepos" : Repos.UpdateRepos()
            Case "listrepos" : Repos.ListRepos()
            Case "listavailable" : Pkgs.ListAvaliablePackages()
            Case "listinstalled" : Pkgs.ListInstalledPackages()
            Case "install" : Pkgs.InstallPackage(args(1), args(2))
            Case "remove" : Pkgs.RemovePackage(args(1))
            Case "update" : Pkgs.UpdatePackages()
            Case Else
                Console.WriteLine("Verbs: addrepo URL, removerepo NAME, updaterepos, listrepos, listavailable, listinstalled, install NAME ARCH, remove NAME, update")
        End Select
    End Sub
End Module
