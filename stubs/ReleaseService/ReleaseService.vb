' Stand-in for the release web service at http://webservice.example/release.asmx, a server that can't
' be had here. It answers the SOAP 1.1 call calsaTecRelease with the version it was started with, and
' anything else with a fault. It listens on 127.0.0.1 only; clients reach it as their HTTP proxy.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml

''' <summary>
''' Serves one request per connection and then closes it, without reading the request line, so any
''' method or path gets the same answer; the body is read only by its Content-Length, so a chunked
''' request body, which an HTTP/1.1 server must accept, is read here as empty and the call is
''' refused with a fault.
''' </summary>
Module ReleaseService

    Private Const ServiceNamespace As String = "http:/webservice.calsaTec.com"

    ''' <summary>mono ReleaseService.exe version [port]</summary>
    Sub Main(ByVal args() As String)
        Dim port As Integer = 8080
        If args.Length > 1 Then port = CInt(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Release service answering " & args(0) & " on 127.0.0.1:" & port)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Answer(client.GetStream(), args(0))
                Catch failure As IOException
                    Console.WriteLine(failure.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Answer(ByVal stream As NetworkStream, ByVal version As String)
        Dim head As New StringBuilder
        Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim character As Integer = stream.ReadByte()
            If character < 0 Then Throw New IOException("Connection closed before the request's end")
            head.Append(ChrW(character))
        Loop
        Dim length As Integer = 0
        Dim action As String = ""
        For Each line As String In Split(head.ToString(), vbCrLf)
            Dim colon As Integer = InStr(line, ":")
            If colon = 0 Then Continue For
            Select Case LCase(Left(line, colon - 1))
                Case "content-length" : length = CInt(Mid(line, colon + 1))
                Case "soapaction" : action = Trim(Mid(line, colon + 1))
                Case "expect" : Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            End Select
        Next
        Dim body As String = Encoding.UTF8.GetString(New BinaryReader(stream).ReadBytes(length))

        If action = """" & ServiceNamespace & "/calsaTecRelease""" And IsReleaseCall(body) Then
            Console.WriteLine("calsaTecRelease answered " & version)
            Reply(stream, "200 OK", "<calsaTecReleaseResponse xmlns=""" & ServiceNamespace & """><calsaTecReleaseResult>" & System.Security.SecurityElement.Escape(version) & "</calsaTecReleaseResult></calsaTecReleaseResponse>")
        Else
            Console.WriteLine("Refused a call other than calsaTecRelease: " & action)
            Reply(stream, "500 Internal Server Error", "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>This service answers calsaTecRelease only</faultstring></soap:Fault>")
        End If
    End Sub

    ''' <summary>Whether the body is a SOAP envelope holding the wrapped literal calsaTecRelease element.</summary>
    Private Function IsReleaseCall(ByVal body As String) As Boolean
        Dim envelope As New XmlDocument
        Try
            envelope.LoadXml(body)
        Catch
            Return False
        End Try
        Dim names As New XmlNamespaceManager(envelope.NameTable)
        names.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
        names.AddNamespace("release", ServiceNamespace)
        Return envelope.SelectSingleNode("/soap:Envelope/soap:Body/release:calsaTecRelease", names) IsNot Nothing
    End Function

    Private Sub Reply(ByVal stream As NetworkStream, ByVal status As String, ByVal content As String)
        Dim envelope As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & content & "</soap:Body></soap:Envelope>")
        Send(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & envelope.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(envelope, 0, envelope.Length)
    End Sub

    Private Sub Send(ByVal stream As NetworkStream, ByVal text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

End Module
