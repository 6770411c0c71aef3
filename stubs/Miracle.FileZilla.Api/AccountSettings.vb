' Stand-in for the account settings of the client library Miracle.FileZilla.Api: only the members
' that velroLix calls. The classes are serialized as XML text (see FileZillaApi).
Imports System.Security.Cryptography
Imports System.Text

Public Class AccountSettings
    Public Property Users As New List(Of User)
    Public Property Groups As New List(Of Group)
End Class

''' <summary>
''' The settings that a group and a user share.
''' </summary>
Public Class Group
    Public Property GroupName As String
    Public Property ForceSsl As TriState
    Public Property BypassUserLimit As TriState
    Public Property AllowedIPs As New List(Of String)
    Public Property DisallowedIPs As New List(Of String)
    Public Property Comment As String
    Public Property SharedFolders As New List(Of SharedFolder)
End Class

Public Class User
    Inherits Group
    Public Property UserName As String
    Public Property Password As String

    ''' <summary>
    ''' Stores the MD5 digest of the password as lower-case hex, never the plain text. Every
    ''' protocol version of the stand-in server takes the same digest.
    ''' </summary>
    Public Sub AssignPassword(password As String, protocolVersion As Integer)
        Me.Password = Convert.ToHexStringLower(MD5.HashData(Encoding.UTF8.GetBytes(password)))
    End Sub
End Class

Public Class SharedFolder
    Public Property Directory As String
    Public Property AccessRights As AccessRights
    Public Property Aliases As New List(Of String)
End Class

<Flags>
Public Enum AccessRights
    DirCreate = 1
    DirDelete = 2
    DirList = 4
    DirSubdirs = 8
    FileAppend = 16
    FileDelete = 32
    FileRead = 64
    FileWrite = 128
    IsHome = 256
End Enum
