Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace FenteRio
''' <summary>
''' A small SMTP listener on 127.0.0.1 at the mail port of the tests' App.config. It keeps each mail it
''' receives as its RCPT lines followed by its data.
''' </summary>
Public Class MailListener
    ''' <summary>
    ''' The list is filled on the listener thread and read by the tests, so adds go under SyncLock
    ''' on the list itself.
    ''' </summary>
    Public Shared ReadOnly Mails As New List(Of String)
    Private Shared objListener As TcpListener

    Public Shared Sub Start()
        Mails.Clear()
        ' Each Start clears earlier mail, but the port is bound and the thread started only on the
        ' first call.
        If objListener IsNot Nothing Then Return
        objListener = New TcpListener(IPAddress.Loopback, 2526)
        objListener.Start()
        Dim objThread As New Thread(AddressOf Serve)
        ' A background thread does not keep the test process alive, although its accept loop never
        ' ends.
        objThread.IsBackground = True
        objThread.Start()
    End Sub

    Private Shared Sub Serve()
        Do
            Using objClient As TcpClient = objListener.AcceptTcpClient()
                Dim objReader As New StreamReader(objClient.GetStream())
                Dim objWriter As New StreamWriter(objClient.GetStream())
                objWriter.AutoFlush = True
                objWriter.NewLine = vbCrLf
                objWriter.WriteLine("220 localhost")
                Dim strMail As String = ""
                Dim strLine As String = objReader.ReadLine()
                ' Every command gets "250 ok", DATA after a "354" and its data; RCPT lines are
                ' kept as sent.
                Do Until strLine Is Nothing OrElse strLine.StartsWith("QUIT")
                    If strLine.StartsWith("RCPT") Then strMail &= strLine & vbLf
                    If strLine.StartsWith("DATA") Then
                        objWriter.WriteLine("354 go on")
                        strLine = objReader.ReadLine()
                        ' Data lines are kept as sent until a line holding only ".".
                        Do Until strLine = "."
                            strMail &= strLine & vbLf
                            strLine = objReader.ReadLine()
                        Loop
                        SyncLock Mails
                            Mails.Add(strMail)
                        End SyncLock
                        ' Resetting lets a second mail on the same connection start with its own
                        ' RCPT lines.
                        strMail = ""
                    End If
                    objWriter.WriteLine("250 ok")
                    strLine = objReader.ReadLine()
                Loop
                objWriter.WriteLine("221 bye")
            End Using
        Loop
    End Sub
End Class
End Namespace
