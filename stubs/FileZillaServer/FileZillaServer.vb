' Stand-in for FileZilla Server's admin service: holds only the account settings, in an XML file,
' and speaks the protocol that stubs/Miracle.FileZilla.Api describes.
' Start: FileZillaServer PORT ADMINPASSWORD SETTINGSFILE. It listens on 127.0.0.1:PORT and serves
' one connection after another until it is stopped.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module FileZillaServer

    Const ProtocolVersion As Integer = 1

    Sub Main(args As String())
        Dim port = CInt(args(0))
        Dim adminPassword = args(1)
        Dim settingsFile = args(2)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & port)
        Do
            Using client = listener.AcceptTcpClient(), reader As New BinaryReader(client.GetStream()), writer As New BinaryWriter(client.GetStream())
                Try
                    writer.Write(ProtocolVersion)
                    If reader.ReadString() <> adminPassword Then
                        writer.Write("Wrong admin password.")
                        Continue Do
                    End If
                    writer.Write("OK")
                    Do
                        Dim command = reader.ReadString()
                        Select Case command
                            Case "GET"
                                writer.Write(If(File.Exists(settingsFile), File.ReadAllText(settingsFile), "<AccountSettings><Users /><Groups /></AccountSettings>"))
                            Case "SET"
                                File.WriteAllText(settingsFile, XDocument.Parse(reader.ReadString()).ToString())
                                writer.Write("OK")
                            Case Else
                                writer.Write("Unknown command " & command)
                        End Select
                    Loop
                Catch ex As EndOfStreamException
                    ' The client closed the connection.
                Catch ex As Exception
                    Console.WriteLine("ERROR " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

End Module
