Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Serialization
Imports Miracle.FileZilla.Api
Imports Xunit

''' <summary>
''' Each test runs the built program as a process, as a user does, against its own stand-in server
''' (stubs/FileZillaServer) on a free loopback port with a settings file of its own.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates an empty file, so the constructor deletes it at once; with no file
    ''' the server answers GET with empty Users and Groups, and any test can prove that nothing was
    ''' saved by checking that the file is still absent.
    ''' </summary>
    Private ReadOnly settingsFile As String = Path.GetTempFileName()
    Private ReadOnly server As Process
    Private ReadOnly serverArgs As String()

    Public Sub New()
        File.Delete(settingsFile)
        ' Port 0 lets the system pick a free loopback port; the listener is stopped right away so
        ' the server process can bind that same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = Start("FileZillaServer.dll", port.ToString(), "adminpass", settingsFile)
        ' Waits for the server's "Listening on" line, so the program under test only starts once
        ' the server accepts connections.
        server.StandardOutput.ReadLine()
        ' These three arguments come before each test's own arguments; index 1 is the port
        ' argument, which the wrong-password test reuses.
        serverArgs = {"/serveraddr:127.0.0.1", "/serverport:" & port, "/serverpass:adminpass"}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server loops forever serving connections, so it has to be killed.
        server.Kill()
        File.Delete(settingsFile)
    End Sub

    Private Shared Function Start(dll As String, ParamArray args As String()) As Process
        ' Standard output is redirected so that Run can return the program's log and the
        ' constructor can read the server's first line.
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        ' Both dlls are loaded from the test output directory, so the program and the server must
        ' be built into it.
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, dll))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Return Process.Start(info)
    End Function

    Private Shared Function Run(ParamArray args As String()) As String
        Using program = Start("velroLix.dll", args)
            ' Reading all output before WaitForExit keeps the child from blocking on a full output
            ' pipe.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    Private Function RunAgainstServer(ParamArray args As String()) As String
        Return Run(serverArgs.Concat(args).ToArray())
    End Function

    ''' <summary>
    ''' Only valid after a successful SET: it opens the file the server wrote, and the server saves
    ''' the serializer's XML, so the same XmlSerializer reads it back.
    ''' </summary>
    Private Function Settings() As AccountSettings
        Using reader = File.OpenText(settingsFile)
            Return CType(New XmlSerializer(GetType(AccountSettings)).Deserialize(reader), AccountSettings)
        End Using
    End Function

    <Fact>
    Public Sub HelpIsPrintedForQuestionMarkAndForNoArgument()
        Dim output = Run("/?")
        Assert.Contains("INFO  | Help requested.", output)
        Assert.Contains("/serveraddr     ' IP-address of Filezilla server", output)
        Assert.Contains("INFO  | Exit.", output)
        output = Run()
        Assert.Contains("ERROR | Missing arguments, available arguments see below.", output)
        Assert.Contains(" -- Delete group", output)
    End Sub

    <Fact>
    Public Sub AddUserStoresTheUserWithHashedPassword()
        ' Aliases are split at "|" and allowed IPs at ";", as the assertions below expect.
        Dim output = RunAgainstServer("/action:adduser", "/username:myuser", "/groupname:mygroup", "/password:secret",
                                      "/directory:/srv/my user", "/aliases:/pub_html|/public_html", "/acl:DirList,FileRead,IsHome",
                                      "/forcessl:true", "/allowIP:127.0.0.1;10.0.0.100")
        Assert.Contains("INFO  | Action completed.", output)
        Dim user = Assert.Single(Settings().Users)
        Assert.Equal("myuser", user.UserName)
        Assert.Equal("mygroup", user.GroupName)
        ' The expected value is the digest AssignPassword stores; the pwduser test expects the
        ' same digest because it also sets the password "secret".
        Assert.Equal("5eb65d433a752f20d1da4eb86c784c8a", user.Password)
        Assert.Equal(TriState.True, user.ForceSsl)
        Assert.Equal({"127.0.0.1", "10.0.0.100"}, user.AllowedIPs)
        Assert.Empty(user.DisallowedIPs)
        Dim folder = Assert.Single(user.SharedFolders)
        Assert.Equal("/srv/my user", folder.Directory)
        ' DirList 4 + FileRead 64 + IsHome 256 gives 324.
        Assert.Equal(4 + 64 + 256, CInt(folder.AccessRights))
        Assert.Equal({"/pub_html", "/public_html"}, folder.Aliases)
    End Sub

    <Fact>
    Public Sub DelUserRemovesOnlyThatUser()
        ' Each run is its own process and its own connection; the server handles them one after
        ' another, so the second add sees the first user.
        RunAgainstServer("/action:adduser", "/username:first", "/password:a")
        RunAgainstServer("/action:adduser", "/username:second", "/password:b")
        Dim output = RunAgainstServer("/action:deluser", "/username:first")
        Assert.Contains("INFO  | Action completed.", output)
        Assert.Equal("second", Assert.Single(Settings().Users).UserName)
    End Sub

    <Fact>
    Public Sub PwdUserChangesTheStoredHashOnly()
        RunAgainstServer("/action:adduser", "/username:myuser", "/groupname:mygroup", "/password:old")
        ' Only the password is passed, so the group must survive from the add.
        RunAgainstServer("/action:pwduser", "/username:myuser", "/password:secret")
        Dim user = Assert.Single(Settings().Users)
        Assert.Equal("5eb65d433a752f20d1da4eb86c784c8a", user.Password)
        Assert.Equal("mygroup", user.GroupName)
    End Sub

    <Fact>
    Public Sub AddGroupStoresTheGroupWithItsFolder()
        Dim output = RunAgainstServer("/action:addgroup", "/groupname:mygroup", "/directory:/srv/group", "/acl:DirList,DirSubdirs",
                                      "/passusrlmt:1", "/comment:Team")
        Assert.Contains("INFO  | Action completed.", output)
        Dim group = Assert.Single(Settings().Groups)
        Assert.Equal("mygroup", group.GroupName)
        Assert.Equal(TriState.True, group.BypassUserLimit)
        Assert.Equal("Team", group.Comment)
        Assert.Empty(group.AllowedIPs)
        Dim folder = Assert.Single(group.SharedFolders)
        Assert.Equal("/srv/group", folder.Directory)
        Assert.Equal(AccessRights.DirList Or AccessRights.DirSubdirs, folder.AccessRights)
    End Sub

    <Fact>
    Public Sub DelGroupRemovesOnlyThatGroup()
        RunAgainstServer("/action:addgroup", "/groupname:first", "/directory:/srv/a")
        RunAgainstServer("/action:addgroup", "/groupname:second", "/directory:/srv/b")
        Dim output = RunAgainstServer("/action:delgroup", "/groupname:first")
        Assert.Contains("INFO  | Action completed.", output)
        Assert.Equal("second", Assert.Single(Settings().Groups).GroupName)
    End Sub

    <Fact>
    Public Sub MissingValuesAreAllLoggedAndNothingRuns()
        ' Every missing value is logged, not just the first one.
        Dim output = Run("/action:adduser")
        For Each line In {"/serveraddr: <none>", "/serverport: <none>", "/serverpass: <none>", "/username:   <none>", "/password:   <none>"}
            Assert.Contains("ERROR | " & line, output)
        Next
        Assert.Contains("ERROR | Missing arguments, to display help use /?.", output)
        output = RunAgainstServer("/action:addgroup", "/groupname:mygroup")
        Assert.Contains("ERROR | /directory:  <none>", output)
        Assert.Contains("ERROR | Missing arguments, to display help use /?.", output)
        ' An unknown action is rejected before connecting, so no settings file can be written.
        output = RunAgainstServer("/action:rename", "/username:myuser")
        Assert.Contains("ERROR | /action:     value must be", output)
        Assert.DoesNotContain("Connecting to server.", output)
        Assert.False(File.Exists(settingsFile))
    End Sub

    <Fact>
    Public Sub WrongServerPasswordIsLoggedAndChangesNothing()
        ' Only the server password differs from serverArgs; the server answers "Wrong admin
        ' password." and the program logs that text.
        Dim output = Run("/serveraddr:127.0.0.1", serverArgs(1), "/serverpass:wrong", "/action:deluser", "/username:myuser")
        Assert.Contains("ERROR | Wrong admin password.", output)
        Assert.DoesNotContain("Action completed.", output)
        Assert.False(File.Exists(settingsFile))
    End Sub

    <Fact>
    Public Sub PwdUserForUnknownUserWritesNothing()
        ' The program reads the settings, finds no such user and never sends SET, so the file
        ' stays absent.
        Dim output = RunAgainstServer("/action:pwduser", "/username:nobody", "/password:secret")
        Assert.Contains("ERROR | User nobody not found.", output)
        Assert.False(File.Exists(settingsFile))
    End Sub

End Class
