' Stand-in for the licence web service at http://regsvc.licensing.example/, which can't be had here.
' The site reaches it as its HTTP proxy (http_proxy=http://127.0.0.1:<port>, the port its first argument).
' It always refuses: every request gets "unregistered", as an XML declaration and one element, the form
' that LR2.RegLog.GetXMLRead reads. It prints each request line, with the URL that the site asked for.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module LicenceServer
    Sub Main(ByVal Args As String())
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Do
            Using Client = Listener.AcceptTcpClient(), Stream = Client.GetStream()
                Dim Reader As New StreamReader(Stream)
                Console.WriteLine(Reader.ReadLine())
                Do While Reader.ReadLine() <> ""
                Loop
                Dim Body = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<string>unregistered</string>"
                Dim Writer As New StreamWriter(Stream)
                Writer.Write("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf &
                             "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & Body)
                Writer.Flush()
            End Using
        Loop
    End Sub
End Module
