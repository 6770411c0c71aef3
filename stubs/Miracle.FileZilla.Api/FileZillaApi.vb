' Stand-in for the admin client of the client library Miracle.FileZilla.Api: only the members
' that velroLix calls. It talks to the stand-in server in stubs/FileZillaServer over TCP: the
' server sends its protocol version (Int32), the client sends the admin password and the server
' answers "OK" or the reason it refuses; then the client sends "GET" (answered by the account
' settings as XML) or "SET" and the XML (answered by "OK"). Strings are length-prefixed, as
' BinaryWriter writes them.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Serialization

Public Interface IFileZillaApi
    Inherits IDisposable
    ReadOnly Property ProtocolVersion As Integer
    Sub Connect(password As String)
    Function GetAccountSettings() As AccountSettings
    Sub SetAccountSettings(settings As AccountSettings)
End Interface

Public Class FileZillaApi
    Implements IFileZillaApi

    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(AccountSettings))
    Private ReadOnly address As IPAddress
    Private ReadOnly port As Integer
    Private client As TcpClient
    Private reader As BinaryReader
    Private writer As BinaryWriter

    Public Sub New(address As IPAddress, port As Integer)
        Me.address = address
        Me.port = port
    End Sub

    Public ReadOnly Property ProtocolVersion As Integer Implements IFileZillaApi.ProtocolVersion

    Public Sub Connect(password As String) Implements IFileZillaApi.Connect
        client = New TcpClient(address.AddressFamily)
        client.Connect(address, port)
        reader = New BinaryReader(client.GetStream())
        writer = New BinaryWriter(client.GetStream())
        _ProtocolVersion = reader.ReadInt32()
        writer.Write(password)
        ExpectOK()
    End Sub

    Public Function GetAccountSettings() As AccountSettings Implements IFileZillaApi.GetAccountSettings
        writer.Write("GET")
        Using text As New StringReader(reader.ReadString())
            Return CType(Serializer.Deserialize(text), AccountSettings)
        End Using
    End Function

    Public Sub SetAccountSettings(settings As AccountSettings) Implements IFileZillaApi.SetAccountSettings
        Using text As New StringWriter()
            Serializer.Serialize(text, settings)
            writer.Write("SET")
            writer.Write(text.ToString())
        End Using
        ExpectOK()
    End Sub

    Private Sub ExpectOK()
        Dim answer = reader.ReadString()
        If answer <> "OK" Then Throw New IOException(answer)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        client?.Dispose()
    End Sub
End Class
