' Command-line tool that edits the user and group accounts of a FileZilla server through its admin
' interface, using the Miracle.FileZilla.Api client. Main copies each "/switch:value" argument
' into a module-level string and checks that the fields the chosen /action needs are present,
' echoing them with UTC timestamps. Only then does it call one of five action routines. Each
' action routine opens its own connection from the shared server fields, reads the whole account
' settings, changes users or groups in that object and writes it back with SetAccountSettings.
' Exceptions from anything run inside Main's Try end up in its Catch, and Quit ends the process,
' so nothing after a call to it runs.
Imports System.Net
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Collections
Imports System.Collections.Generic
Imports Miracle.FileZilla.Api
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem

Module velroLix

    ''' <summary>
    ''' Each switch value is kept in its own module-level string, which the action routines read
    ''' directly instead of taking parameters. An empty string means the switch was not given, and
    ''' that is what every check in Main and every action routine tests for. Values are stored
    ''' exactly as typed with no trimming; only /action is lowercased.
    ''' </summary>
    Dim strServerAddr As String = ""
    Dim strServerPort As String = ""
    Dim strServerPass As String = ""
    Dim strAction As String = ""
    Dim strUserName As String = ""
    Dim strGroupName As String = ""
    Dim strUserPass As String = ""
    Dim strUserDir As String = ""
    Dim strUserDirAlias As String = ""
    Dim strACL As String = ""
    Dim strForceSSL As String = ""
    Dim strComment As String = ""
    Dim strAllowIP As String = ""
    Dim strDisallowIP As String = ""
    Dim strByPassUserLimit As String = ""
    ''' <summary>
    ''' Shared log timestamp, refreshed from the UTC clock before most console lines. The
    ''' day.month.year format with milliseconds and the invariant culture keeps the output the same
    ''' whatever the machine's regional settings are.
    ''' </summary>
    Dim timestamp As String = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)

    ''' <summary>
    ''' Parses the arguments, validates them for the requested action, then dispatches. Validation
    ''' does not stop at the first problem: isOK gathers every failure, so all missing fields are
    ''' reported in one run before any action routine is called.
    ''' </summary>
    Sub Main()

        Try
            timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Console.WriteLine(timestamp & ": INFO  | velroLix.exe " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)

            ' GetCommandLineArgs puts the executable path at index 0, so Length > 1 means at least
            ' one real argument was given. The path itself also passes through the loop below.
            Dim args As String() = System.Environment.GetCommandLineArgs()
            If args.Length > 1 Then

                Dim parser1 As String = ""
                Dim parser2 As String = ""
                Dim parser3 As String = ""
                Dim isOK As Boolean

                ' Each argument is tested against every switch by substring, not by position or
                ' prefix, and a later argument with the same switch overwrites the earlier value.
                ' String.Contains is case-sensitive, so "/ACTION:adduser" is not recognised as a
                ' switch.
                For Each line As String In args
                    If line.Contains("/serveraddr") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        strServerAddr = parser3
                    End If
                    If line.Contains("/serverport") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' The port stays a string here. It is converted with CInt only when an
                        ' action routine builds its connection, so a non-numeric port fails there,
                        ' not during validation.
                        strServerPort = parser3
                    End If
                    If line.Contains("/serverpass") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' Held in memory as typed; the echo below prints asterisks in place of it.
                        strServerPass = parser3
                    End If
                    If line.Contains("/action") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        strAction = parser3
                        ' Only the action is lowercased, so "/action:AddUser" matches the
                        ' lowercase names checked below, while every other value keeps its case.
                        strAction = strAction.ToLower
                    End If
                    If line.Contains("/username") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' The username is later matched against existing users by exact name in
                        ' DeleteFTPUser and PwdFTPUser.
                        strUserName = parser3
                    End If
                    If line.Contains("/groupname") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' Optional for adduser but required for addgroup and delgroup; the same
                        ' field serves both cases.
                        strGroupName = parser3
                    End If
                    If line.Contains("/password") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        strUserPass = parser3
                    End If
                    If line.Contains("/directory") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' A directory with spaces must be quoted on the command line so that the
                        ' shell delivers it as one argument.
                        strUserDir = parser3
                    End If
                    If line.Contains("/aliases") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' Stored unsplit; AddFTPUser and AddFTPGroup split it on '|' into separate
                        ' alias entries.
                        strUserDirAlias = parser3
                    End If
                    If line.Contains("/acl") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' Kept as one string. Rights are later found in it by substring, so any
                        ' separator, or none, works.
                        strACL = parser3
                    End If
                    If line.Contains("/forcessl") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' Later, only the strings "true" or "1" turn this on; any other value,
                        ' including an empty one, gives TriState.False.
                        strForceSSL = parser3
                    End If
                    If line.Contains("/comment") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        strComment = parser3
                    End If
                    If line.Contains("/allowIP") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' Stored unsplit; the action routines split it on ';' and drop empty
                        ' entries.
                        strAllowIP = parser3
                    End If
                    If line.Contains("/disallowIP") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        strDisallowIP = parser3
                    End If
                    If line.Contains("/passusrlmt") Then
                        If line.Contains(":") Then
                            parser1 = line.Substring(0, line.IndexOf(":"))
                        End If
                        Dim i As Integer
                        i = InStr(line, ":", CompareMethod.Binary)
                        parser2 = line.Substring(0, i - 2)
                        parser3 = line.Substring(i + (":").Length - 1)
                        ' Read the same way as /forcessl: only "true" or "1" enables it in the
                        ' action routines.
                        strByPassUserLimit = parser3
                    End If
                    ' /? prints the help and calls Quit, which ends the process at once. Arguments
                    ' after it are never parsed, and values already stored from earlier arguments
                    ' are never used.
                    If line.Contains("/?") Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | Help requested. " & strUserDirAlias)
                        Help()
                        Quit()
                    End If

                Next

                ' isOK starts True, and each failed check below sets it to False. Nothing sets it
                ' back, so a single failure blocks the dispatch.
                isOK = True
                timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                Console.WriteLine(timestamp & ": INFO  | --- Parameter --- ")
                ' The three connection fields are required for every action, because each action
                ' routine connects with them.
                If strServerAddr = "" Then
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": ERROR | /serveraddr: <none>")
                    isOK = False
                Else
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": INFO  | /serveraddr: " & strServerAddr)
                End If

                If strServerPort = "" Then
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": ERROR | /serverport: <none>")
                    isOK = False
                Else
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": INFO  | /serverport: " & strServerPort)
                End If

                If strServerPass = "" Then
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": ERROR | /serverpass: <none>")
                    isOK = False
                Else
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": INFO  | /serverpass: ********")
                End If

                ' The action must be one of five lowercase names; any other value, or none, is an
                ' error. The later checks are keyed on exact action names, so an unknown action
                ' skips them all and only this error is added.
                If strAction = "adduser" Or strAction = "deluser" Or strAction = "pwduser" Or strAction = "addgroup" Or strAction = "delgroup" Then
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": INFO  | /action:     " & strAction)
                Else
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": ERROR | /action:     value must be ""adduser"", ""deluser"", ""pwduser"", ""addgroup"" or ""delgroup""")
                    isOK = False
                End If

                ' All three user actions need a username, since the user is created or found by
                ' that name.
                If strAction = "adduser" Or strAction = "deluser" Or strAction = "pwduser" Then
                    If strUserName = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": ERROR | /username:   <none>")
                        isOK = False
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /username:   " & strUserName)
                    End If
                End If

                ' For adduser only the password is required here. A missing directory prints an
                ' ERROR line but leaves isOK as it is, and AddFTPUser then creates the user with
                ' no shared folder. The other fields are optional and only echoed.
                If strAction = "adduser" Then
                    If strGroupName = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /groupname:  <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /groupname:  " & strGroupName)
                    End If

                    If strUserPass = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": ERROR | /password:   <none>")
                        isOK = False
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /password:   ********")
                    End If

                    If strUserDir = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": ERROR | /directory:  <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /directory:  " & strUserDir)
                    End If

                    ' An empty /aliases is shown as "/", but nothing is stored for it: AddFTPUser
                    ' then builds the shared folder without an Aliases list.
                    If strUserDirAlias = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /aliases:    /")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /aliases:    " & strUserDirAlias)
                    End If

                    ' The ACL text is echoed as given and is not checked against the known right
                    ' names. A misspelt right is simply not matched when the rights are summed.
                    If strACL = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /acl:        <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /acl:        " & strACL)
                    End If

                    If strForceSSL = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /forcessl:   <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /forcessl:   " & strForceSSL)
                    End If

                    ' IP lists are echoed unsplit, and their entries are not checked as addresses
                    ' at this point.
                    If strAllowIP = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /allowIP:    <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /allowIP:    " & strAllowIP)
                    End If

                    If strDisallowIP = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /disallowIP: <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /disallowIP:  " & strDisallowIP)
                    End If

                    If strByPassUserLimit = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /passusrlmt: <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /passusrlmt:  " & strByPassUserLimit)
                    End If

                    If strComment = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /comment:    <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /comment:    " & strComment)
                    End If

                End If

                ' pwduser needs the new password as well as the username checked above.
                If strAction = "pwduser" Then
                    If strUserPass = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": ERROR | /password:   <none>")
                        isOK = False
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /password:   ********")
                    End If
                End If

                ' Both group actions identify the group by name, so a missing name blocks them,
                ' unlike adduser where the group name is optional.
                If strAction = "addgroup" Or strAction = "delgroup" Then
                    If strGroupName = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": ERROR | /groupname:  <none>")
                        isOK = False
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /groupname:  " & strGroupName)
                    End If
                End If

                ' Unlike adduser, addgroup treats a missing directory as blocking, because
                ' AddFTPGroup always creates a shared folder from it.
                If strAction = "addgroup" Then
                    If strUserDir = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": ERROR | /directory:  <none>")
                        isOK = False
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /directory:  " & strUserDir)
                    End If


                    If strUserDirAlias = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /aliases:    /")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /aliases:    " & strUserDirAlias)
                    End If

                    If strACL = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /acl:        <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /acl:        " & strACL)
                    End If

                    If strForceSSL = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /forcessl:   <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /forcessl:   " & strForceSSL)
                    End If

                    If strAllowIP = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /allowIP:    <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /allowIP:    " & strAllowIP)
                    End If

                    If strDisallowIP = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /disallowIP: <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /disallowIP:  " & strDisallowIP)
                    End If

                    If strByPassUserLimit = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /passusrlmt: <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /passusrlmt:  " & strByPassUserLimit)
                    End If

                    If strComment = "" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /comment:    <none>")
                    Else
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | /comment:    " & strComment)
                    End If

                End If


                Console.WriteLine(timestamp & ": INFO  | --- Parameter --- ")
                ' Dispatch happens only when every check passed. Exactly one branch can match,
                ' because the action was already limited to the five names.
                If isOK = True Then
                    If strAction = "adduser" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | Add requested user. ")
                        AddFTPUser()
                    ElseIf strAction = "deluser" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | Delete requested user. ")
                        DeleteFTPUser()
                    ElseIf strAction = "pwduser" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | Change password on requested user. ")
                        PwdFTPUser()
                    ElseIf strAction = "addgroup" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | Add requested group. ")
                        AddFTPGroup()
                    ElseIf strAction = "delgroup" Then
                        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        Console.WriteLine(timestamp & ": INFO  | Delete requested group. ")
                        DeleteFTPGroup()
                    End If
                Else
                    ' At least one check failed. Each failure was printed above, and no connection
                    ' is made.
                    timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    Console.WriteLine(timestamp & ": ERROR | Missing arguments, to display help use /?.")
                End If
            Else
                ' With no arguments at all, the help is printed instead, and control then reaches
                ' the Quit below.
                timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
                Console.WriteLine(timestamp & ": ERROR | Missing arguments, available arguments see below.")
                Help()
            End If
            ' Quit ends the process here, so Main never returns normally from a run that reaches
            ' this line.
            Quit()
        Catch ex As Exception
            ' Catches any exception from parsing, address or port conversion, or the server calls.
            ' Only the message is printed; Quit is not called and Main simply returns.
            timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Console.WriteLine(timestamp & ": ERROR | " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new user from the module fields and appends it to the server's user list. The
    ''' aliases, IP lists, flags and rights are prepared first. The connection is then made, and
    ''' Connect, GetAccountSettings, the edit and SetAccountSettings run inside one Using block, so
    ''' the API object is disposed even when a call throws.
    ''' </summary>
    Sub AddFTPUser()

        ' Splitting on '|' gives one alias per entry, so "/pub_html|/public_html" gives two. An
        ' empty string still yields one empty entry, but the list is attached below only when
        ' strUserDirAlias is not empty, so that entry is never stored.
        Dim SharedListAliasesWithSlash As System.Collections.Generic.List(Of String) = New List(Of String)
        Dim SharedListAlias As String
        For Each SharedListAlias In strUserDirAlias.Split("|"c)
            SharedListAliasesWithSlash.Add(SharedListAlias)
        Next

        Dim strAllowIPSplit() As String
        ' Addresses are separated by ';'. Empty entries are dropped, so with no /allowIP or
        ' /disallowIP the list handed to the user is empty.
        strAllowIPSplit = strAllowIP.Split(";", StringSplitOptions.RemoveEmptyEntries)
        Dim strDisallowIPSplit() As String
        strDisallowIPSplit = strDisallowIP.Split(";", StringSplitOptions.RemoveEmptyEntries)

        Dim lstAllowIP As List(Of String)
        Dim lstDisallowIP As List(Of String)
        ' ToList turns the split arrays into the List(Of String) values that the user's AllowedIPs
        ' and DisallowedIPs take.
        lstAllowIP = strAllowIPSplit.ToList
        lstDisallowIP = strDisallowIPSplit.ToList

        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Console.WriteLine(timestamp & ": INFO  | Connecting to server. ")

        ' IPAddress.Parse accepts only a literal IPv4 or IPv6 address, so a host name throws
        ' FormatException here, and CInt throws on a non-numeric or out-of-range port. Both are
        ' caught in Main's Catch before anything is sent to the server.
        Using ftpApi As IFileZillaApi = New FileZillaApi(IPAddress.Parse(strServerAddr), CInt(strServerPort))
            Dim setForceSSL As TriState
            ' Only the strings "true" or "1" give TriState.True; everything else gives
            ' TriState.False. The third TriState value is never produced, so the user always gets
            ' an explicit setting.
            If strForceSSL = "true" Or strForceSSL = "1" Then
                setForceSSL = TriState.True
            Else
                setForceSSL = TriState.False
            End If

            Dim setByPassUserLimit As TriState
            If strByPassUserLimit = "true" Or strByPassUserLimit = "1" Then
                setByPassUserLimit = TriState.True
            Else
                setByPassUserLimit = TriState.False
            End If

            ' Each right adds its flag at most once, and rights are found by case-sensitive
            ' substring, so separators and order do not matter. For example,
            ' "DirList,FileRead,IsHome" gives 4 + 64 + 256 = 324, and all nine give 511, well
            ' within UInt16. The sum is cast back to AccessRights.
            Dim setAccessRights As UInt16 = 0
            If strACL.Contains("DirList") Then
                setAccessRights = setAccessRights + AccessRights.DirList
            End If
            If strACL.Contains("DirSubdirs") Then
                setAccessRights = setAccessRights + AccessRights.DirSubdirs
            End If
            If strACL.Contains("DirCreate") Then
                setAccessRights = setAccessRights + AccessRights.DirCreate
            End If
            If strACL.Contains("DirDelete") Then
                setAccessRights = setAccessRights + AccessRights.DirDelete
            End If
            If strACL.Contains("FileRead") Then
                setAccessRights = setAccessRights + AccessRights.FileRead
            End If
            If strACL.Contains("FileWrite") Then
                setAccessRights = setAccessRights + AccessRights.FileWrite
            End If
            If strACL.Contains("FileDelete") Then
                setAccessRights = setAccessRights + AccessRights.FileDelete
            End If
            If strACL.Contains("FileAppend") Then
                setAccessRights = setAccessRights + AccessRights.FileAppend
            End If
            If strACL.Contains("IsHome") Then
                setAccessRights = setAccessRights + AccessRights.IsHome
            End If

            ' Connect authenticates with the admin password. GetAccountSettings then returns the
            ' settings object, which is edited in memory and handed back whole at the end.
            ftpApi.Connect(strServerPass)
            Dim settings = ftpApi.GetAccountSettings
            ' GroupName is assigned as given and may be empty when /groupname was omitted; the
            ' other fields likewise take empty strings or empty lists unchanged.
            Dim newUser As New User() With
            {
                .GroupName = strGroupName,
                .UserName = strUserName,
                .ForceSsl = setForceSSL,
                .AllowedIPs = lstAllowIP,
                .DisallowedIPs = lstDisallowIP,
                .BypassUserLimit = setByPassUserLimit,
                .Comment = strComment
            }
            ' Without a directory no shared folder is created at all, so /acl and /aliases have no
            ' effect on the user.
            If strUserDir <> "" Then
                If strUserDirAlias = "" Then
                    newUser.SharedFolders = New List(Of SharedFolder) From
                    {
                        New SharedFolder With
                        {
                            .Directory = strUserDir,
                            .AccessRights = CType(setAccessRights, AccessRights)
                        }
                    }
                Else
                    ' Same folder as the branch above, plus the alias list built at the top of
                    ' this routine; the two branches differ only in Aliases.
                    newUser.SharedFolders = New List(Of SharedFolder) From
                    {
                        New SharedFolder With
                        {
                            .Directory = strUserDir,
                            .AccessRights = CType(setAccessRights, AccessRights),
                            .Aliases = SharedListAliasesWithSlash
                        }
                    }
                End If
            End If
            ' AssignPassword receives the plain password together with the API's ProtocolVersion,
            ' read here after Connect.
            newUser.AssignPassword(strUserPass, ftpApi.ProtocolVersion)
            ' No existing user is looked up first, so the new entry is appended even when a user
            ' with the same name is already in the list.
            settings.Users.Add(newUser)
            ' The settings object, holding the existing users and groups plus the new user, is
            ' sent back here.
            ftpApi.SetAccountSettings(settings)

        End Using
        ' Reached only when no exception was thrown, so this line follows a completed
        ' SetAccountSettings call.
        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Console.WriteLine(timestamp & ": INFO  | Action completed. ")
    End Sub
    ''' <summary>
    ''' Removes users by name from the fetched settings and writes them back. Every entry whose name
    ''' equals /username is removed. When none matches, the unchanged settings are still sent back
    ''' and "Action completed" is still printed.
    ''' </summary>
    Sub DeleteFTPUser()

        Console.WriteLine(DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture) & ": INFO  | Connecting to server. ")

        Using ftpApi As IFileZillaApi = New FileZillaApi(IPAddress.Parse(strServerAddr), CInt(strServerPort))

            ftpApi.Connect(strServerPass)
            Dim settings = ftpApi.GetAccountSettings

            ' RemoveAll drops all matches in one pass, so duplicate names are all removed, not
            ' just the first.
            settings.Users.RemoveAll(Function(x) x.UserName = strUserName)

            ftpApi.SetAccountSettings(settings)

        End Using
        Console.WriteLine(DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture) & ": INFO  | Action completed. ")
    End Sub
    ''' <summary>
    ''' Changes the password of a user found by name. If no user matches, an error line is printed
    ''' and SetAccountSettings is skipped, so nothing is written back; the final "Action completed"
    ''' line is printed in both cases.
    ''' </summary>
    Sub PwdFTPUser()
        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Console.WriteLine(timestamp & ": INFO  | Connecting to server. ")

        Using ftpApi As IFileZillaApi = New FileZillaApi(IPAddress.Parse(strServerAddr), CInt(strServerPort))

            ftpApi.Connect(strServerPass)
            Dim settings = ftpApi.GetAccountSettings
            ' FirstOrDefault returns Nothing when no user matches. If several share the name, only
            ' the first one gets the new password.
            Dim changePwdUser As User = settings.Users.FirstOrDefault(Function(x) x.UserName = strUserName)
            If changePwdUser Is Nothing Then
                Console.WriteLine(timestamp & ": ERROR | User " & strUserName & " not found. ")
            Else
                ' The password is hashed against the connected API's ProtocolVersion, the same way
                ' as for a new user in AddFTPUser.
                changePwdUser.AssignPassword(strUserPass, ftpApi.ProtocolVersion)
                ftpApi.SetAccountSettings(settings)
            End If
        End Using
        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Console.WriteLine(timestamp & ": INFO  | Action completed. ")
    End Sub

    ''' <summary>
    ''' Builds a group the same way AddFTPUser builds a user: the same alias, IP, flag and rights
    ''' handling, but with no password. The group always gets one shared folder, which relies on
    ''' Main having required /directory for addgroup. The new group is appended to Groups without
    ''' checking for an existing one of the same name.
    ''' </summary>
    Sub AddFTPGroup()

        Dim SharedListAliasesWithSlash As System.Collections.Generic.List(Of String) = New List(Of String)
        Dim SharedListAlias As String
        ' Same '|' split as in AddFTPUser; the single empty entry from an empty string is never
        ' attached, because of the check further down.
        For Each SharedListAlias In strUserDirAlias.Split("|"c)
            SharedListAliasesWithSlash.Add(SharedListAlias)
        Next

        Dim strAllowIPSplit() As String
        strAllowIPSplit = strAllowIP.Split(";", StringSplitOptions.RemoveEmptyEntries)
        Dim strDisallowIPSplit() As String
        strDisallowIPSplit = strDisallowIP.Split(";", StringSplitOptions.RemoveEmptyEntries)

        Dim lstAllowIP As List(Of String)
        Dim lstDisallowIP As List(Of String)
        lstAllowIP = strAllowIPSplit.ToList
        lstDisallowIP = strDisallowIPSplit.ToList

        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Console.WriteLine(timestamp & ": INFO  | Connecting to server. ")

        Using ftpApi As IFileZillaApi = New FileZillaApi(IPAddress.Parse(strServerAddr), CInt(strServerPort))
            Dim setForceSSL As TriState
            If strForceSSL = "true" Or strForceSSL = "1" Then
                setForceSSL = TriState.True
            Else
                setForceSSL = TriState.False
            End If

            Dim setByPassUserLimit As TriState
            If strByPassUserLimit = "true" Or strByPassUserLimit = "1" Then
                setByPassUserLimit = TriState.True
            Else
                setByPassUserLimit = TriState.False
            End If

            ' Same substring-based sum as in AddFTPUser, held in a UInt64 here. Each right is
            ' added at most once, so the total is the sum of the distinct flags found before the
            ' cast to AccessRights.
            Dim setAccessRights As UInt64 = 0
            If strACL.Contains("DirList") Then
                setAccessRights += AccessRights.DirList
            End If
            If strACL.Contains("DirSubdirs") Then
                setAccessRights += AccessRights.DirSubdirs
            End If
            If strACL.Contains("DirCreate") Then
                setAccessRights += AccessRights.DirCreate
            End If
            If strACL.Contains("DirDelete") Then
                setAccessRights += AccessRights.DirDelete
            End If
            If strACL.Contains("FileRead") Then
                setAccessRights += AccessRights.FileRead
            End If
            If strACL.Contains("FileWrite") Then
                setAccessRights += AccessRights.FileWrite
            End If
            If strACL.Contains("FileDelete") Then
                setAccessRights += AccessRights.FileDelete
            End If
            If strACL.Contains("FileAppend") Then
                setAccessRights += AccessRights.FileAppend
            End If
            If strACL.Contains("IsHome") Then
                setAccessRights += AccessRights.IsHome
            End If

            ' Connect comes after the local preparation, and the fetched settings are edited in
            ' memory and then written back whole.
            ftpApi.Connect(strServerPass)
            Dim settings = ftpApi.GetAccountSettings
            Dim newGroup As New Group() With
            {
                .GroupName = strGroupName,
                .ForceSsl = setForceSSL,
                .AllowedIPs = lstAllowIP,
                .DisallowedIPs = lstDisallowIP,
                .BypassUserLimit = setByPassUserLimit,
                .Comment = strComment
            }
            ' Only the Aliases list depends on /aliases. When it is empty, the shared folder is
            ' created without one.
            If strUserDirAlias = "" Then
                newGroup.SharedFolders = New List(Of SharedFolder) From
                {
                        New SharedFolder With
                        {
                            .Directory = strUserDir,
                            .AccessRights = CType(setAccessRights, AccessRights)
                        }
                }
            Else
                newGroup.SharedFolders = New List(Of SharedFolder) From
                {
                        New SharedFolder With
                        {
                            .Directory = strUserDir,
                            .AccessRights = CType(setAccessRights, AccessRights),
                            .Aliases = SharedListAliasesWithSlash
                        }
                }
            End If
            settings.Groups.Add(newGroup)
            ' Sends back the existing accounts plus the new group in one call.
            ftpApi.SetAccountSettings(settings)

        End Using
        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Console.WriteLine(timestamp & ": INFO  | Action completed. ")
    End Sub
    ''' <summary>
    ''' Removes every group whose name equals /groupname, then writes the settings back. Users are
    ''' not touched here, and when no group matches, the unchanged settings are still sent and
    ''' completion is still printed.
    ''' </summary>
    Sub DeleteFTPGroup()

        Console.WriteLine(DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture) & ": INFO  | Connecting to server. ")

        Using ftpApi As IFileZillaApi = New FileZillaApi(IPAddress.Parse(strServerAddr), CInt(strServerPort))

            ftpApi.Connect(strServerPass)
            Dim settings = ftpApi.GetAccountSettings

            ' RemoveAll removes all matching entries, so duplicate group names disappear together.
            settings.Groups.RemoveAll(Function(x) x.GroupName = strGroupName)

            ftpApi.SetAccountSettings(settings)

        End Using
        Console.WriteLine(DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture) & ": INFO  | Action completed. ")
    End Sub

    ''' <summary>
    ''' Prints the switch reference and example command lines. It only writes to the console: the /?
    ''' branch calls Quit right after it, while the no-argument branch returns to Main, which
    ''' reaches its own Quit.
    ''' </summary>
    Sub Help()

        Console.WriteLine("")
        Console.WriteLine("/serveraddr     ' IP-address of Filezilla server (do not use hostname)")
        Console.WriteLine("/serverport     ' Port of Filezilla admin service")
        Console.WriteLine("/serverpass     ' Password of Filezilla admin service")
        Console.WriteLine("/action         ' Action to take: adduser, deluser, pwduser, addgroup, delgroup")
        Console.WriteLine("/username       ' Only if action:adduser/deluser/pwduser, secify a username")
        Console.WriteLine("/password       ' Only if action:adduser/pwduser, specify a passwort")
        Console.WriteLine("/groupname      ' Only if action:adduser/addgroup/delgroup, specify a groupname")
        Console.WriteLine("/directory      ' Only if action:adduser/addgroup, specify a directory")
        Console.WriteLine("/aliases        ' Only if action:adduser/addgroup, specify alias(es), separate multiple values by pipe (|)")
        Console.WriteLine("/acl            ' Only if action:adduser/addgroup, specify ACL for alias(es), separate multiple values by comma (,):")
        Console.WriteLine("                ' DirList,DirSubdirs,DirCreate,DirDelete,FileRead,FileWrite,FileDelete,FileAppend,IsHome")
        Console.WriteLine("/forcessl       ' Only if action:adduser/addgroup, force TLS for user login (values: true/false or 1/0)")
        Console.WriteLine("/allowIP        ' Only if action:adduser/addgroup, specify IP-address(es), separate multiple values by semikolon (;)")
        Console.WriteLine("/disallowIP     ' Only if action:adduser/addgroup, specify IP-address(es), separate multiple values by semikolon (;)")
        Console.WriteLine("/passusrlmt     ' Only if action:adduser/addgroup, bypass user limit (values: true/false or 1/0)")
        Console.WriteLine("/comment        ' Only if action:adduser/addgroup, specify a comment in the description of the user/group")
        Console.WriteLine("/?              ' Display this help")
        Console.WriteLine("")
        Console.WriteLine("Examples:")
        Console.WriteLine("")
        Console.WriteLine(" -- Add user")
        ' In the examples, values holding spaces or separators are quoted. The shell strips the
        ' quotes, so each switch arrives as a single argument such as /directory:C:\temp\my user.
        Console.WriteLine("velroLix.exe /serveraddr:127.0.0.1 /serverport:14147 /serverpass:123456 /action:adduser /username:myuser /groupname:mygroup /password:123456 /directory:""C:\temp\my user"" /aliases:""/pub_html|/public_html"" /acl:DirList,DirSubdirs,DirCreate,DirDelete,FileRead,FileWrite,FileDelete,FileAppend,IsHome /forcessl:true /allowIP:""127.0.0.1;10.0.0.100;::1"" /disallowIP:""192.168.1.10"" /passusrlmt:false /comment:""This is a comment""")
        Console.WriteLine("")
        Console.WriteLine(" -- Delete user")
        Console.WriteLine("velroLix.exe /serveraddr:127.0.0.1 /serverport:14147 /serverpass:123456 /action:deluser /username:myuser")
        Console.WriteLine("")
        Console.WriteLine(" -- Change password")
        Console.WriteLine("velroLix.exe /serveraddr:127.0.0.1 /serverport:14147 /serverpass:123456 /action:pwduser /username:myuser /password:123456")
        Console.WriteLine("")
        Console.WriteLine(" -- Add group")
        Console.WriteLine("velroLix.exe /serveraddr:127.0.0.1 /serverport:14147 /serverpass:123456 /action:addgroup /groupname:mygroup /directory:""C:\temp"" /aliases:""/pub_html|/public_html"" /acl:DirList,DirSubdirs,DirCreate,DirDelete,FileRead,FileWrite,FileDelete,FileAppend,IsHome /forcessl:true /allowIP:""127.0.0.1;10.0.0.100;::1"" /disallowIP:""192.168.1.10"" /passusrlmt:false /comment:""This is a comment""")
        Console.WriteLine("")
        Console.WriteLine(" -- Delete group")
        Console.WriteLine("velroLix.exe /serveraddr:127.0.0.1 /serverport:14147 /serverpass:123456 /action:delgroup /groupname:mygroup")
        Console.WriteLine("")


    End Sub
    ''' <summary>
    ''' Logs the exit line and runs VB's End statement, which stops the process immediately. No code
    ''' after any call to Quit runs, including the rest of the argument loop in Main.
    ''' </summary>
    Sub Quit()

        timestamp = DateTime.UtcNow.ToString("dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Console.WriteLine(timestamp & ": INFO  | Exit.")

        End
    End Sub

End Module
