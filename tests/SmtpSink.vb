Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' An SMTP server on 127.0.0.1 for the mail tests: it accepts every message and keeps each one's
''' envelope commands and data as text.
''' </summary>
Public Class SmtpSink
    Implements IDisposable
    Private ReadOnly listener As TcpListener
    ''' <summary>
    ''' Each entry holds one message's commands up to DATA plus its data lines, without the closing
    ''' dot.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)

    Public Sub New(ByVal port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        ' Each accept callback starts the next accept before serving its client, so later
        ' connections are also taken.
        listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
    End Sub

    Private Sub Accept(ByVal ar As IAsyncResult)
        Dim client As TcpClient
        Try
            client = listener.EndAcceptTcpClient(ar)
        Catch ex As ObjectDisposedException
            Return
        End Try
        listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
        Using client
            Dim reader As New IO.StreamReader(client.GetStream)
            Dim writer As New IO.StreamWriter(client.GetStream)
            writer.NewLine = vbCrLf
            writer.AutoFlush = True
            writer.WriteLine("220 localhost")
            Dim message As New Text.StringBuilder
            Dim line As String = reader.ReadLine
            ' Every command other than DATA and QUIT, such as EHLO or MAIL FROM, is answered 250
            ' OK.
            Do Until line Is Nothing OrElse line.ToUpper = "QUIT"
                message.AppendLine(line)
                If line.ToUpper = "DATA" Then
                    writer.WriteLine("354 end with .")
                    line = reader.ReadLine
                    Do Until line = "."
                        message.AppendLine(line)
                        line = reader.ReadLine
                    Loop
                    ' Callbacks run on pool threads, so adds to Messages are locked.
                    SyncLock Messages
                        Messages.Add(message.ToString)
                    End SyncLock
                    ' Commands after DATA start a new entry, so a second message on the same
                    ' connection is kept separately.
                    message.Clear()
                End If
                writer.WriteLine("250 OK")
                line = reader.ReadLine
            Loop
            writer.WriteLine("221 bye")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
