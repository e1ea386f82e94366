' Stand-in for the whois servers that the site asks: answers whois queries on port 43 of the
' address it is given, from a data file of records ("## NAME" starts a record; the lines after it
' are the reply, each ended with CRLF). An unknown domain gets: No match for "NAME".
' Usage: mono Whois.exe ADDRESS RECORDS-FILE
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Whois

    Sub Main(ByVal args() As String)
        Dim records As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim name As String = Nothing
        For Each line As String In File.ReadAllLines(args(1))
            If line.StartsWith("## ") Then
                name = line.Substring(3).Trim()
                records(name) = ""
            ElseIf name IsNot Nothing Then
                records(name) &= line & vbCrLf
            End If
        Next
        Dim listener As New TcpListener(IPAddress.Parse(args(0)), 43)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim stream As NetworkStream = client.GetStream()
                Dim query As String = New StreamReader(stream, Encoding.UTF8).ReadLine().Trim()
                Dim reply As String = Nothing
                If Not records.TryGetValue(query, reply) Then
                    reply = "No match for """ & query.ToUpper() & """." & vbCrLf
                End If
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
                stream.Write(bytes, 0, bytes.Length)
            End Using
        Loop
    End Sub

End Module
