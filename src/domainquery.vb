' Turns a domain name into one HTML table row that shows whether the domain is unregistered,
' reserved, registered, prohibited or could not be checked. GetDomainStatusHtml first calls
' PurgeExpired, then asks domaininfo for a stored whois text. Only when that returns "null" does
' it query live over TCP through QueryWhoisWithReferral, which may pass on to QueryWhoisServer.
' The response text is then matched against keyword groups in a fixed order. The first group that
' matches picks the row's CSS class, its label text from sitesettings and its link.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions

Public Class domainquery

   ''' <summary>
   ''' Returns a row that starts with a line feed; no branch returns an empty string, because the
   ''' last block covers every text no earlier check matched.
   ''' </summary>
   Public Function GetDomainStatusHtml(ByVal requestdomain As String) As String
      Dim returnstring As String = ""
      Dim whoisserver As String = ""
      Dim parts() As String
      Dim partcount As Integer
      Dim dc As domaininfo
      Dim settings As sitesettings
      Dim tld As String
      Dim whois As String
      Dim lowerwhois As String
      Dim found As Integer
      Dim queried As Boolean = False
      ' The displayed name is HTML-encoded. The query-string copy is URL-encoded first and then
      ' HTML-encoded, so it is safe inside the single-quoted href attribute.
      Dim htmldomain As String = HttpUtility.HtmlEncode(requestdomain)
      Dim urldomain As String = HttpUtility.HtmlEncode(HttpUtility.UrlEncode(requestdomain))

      parts = requestdomain.Split("."c)
      partcount = parts.Length
      PurgeExpired()
      dc = New domaininfo
      settings = New sitesettings
      ' The last dot-separated label picks the whois server, so "example.com" gives parts
      ' ("example", "com") and tld "com"; a name without a dot yields the whole name.
      tld = parts(partcount - 1)
      whoisserver = settings.GetWhoisServer(tld)
      whois = dc.GetWhois(requestdomain)
      ' The "null" result is the only case that triggers a live lookup, and queried records that a
      ' lookup took place.
      If whois = "null" Then
         queried = True
         whois = QueryWhoisWithReferral(whoisserver, requestdomain)
      End If
      lowerwhois = whois.ToLower()
      found = 0

      ' The checks run in a fixed order and each sets found to 1, so the first match wins; a text
      ' with both "no match" and "status" is reported as unregistered.
      If found = 0 Then
         If lowerwhois.Contains("no match") Or lowerwhois.Contains("not found") Then
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='unregistered'>" & settings.GetText("unregistered") & "</td> <td> <a class='result' href='" & dc.registrationPage() & "?dom=" & urldomain & "'>" & settings.GetText("register") & "</a></td></tr>"
            found = 1
         End If
      End If

      If found = 0 Then
         If lowerwhois.Contains("reserved list") Then
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='reserved'>" & settings.GetText("reserved") & "</td> <td><a class='result' href='view.aspx?dom=" & urldomain & "'>" & settings.GetText("view") & "</a></td></tr>"
            found = 1
         End If
      End If

      If found = 0 Then
         If lowerwhois.Contains("status") Or lowerwhois.Contains("sponsoring registrar") Or lowerwhois.Contains("active") Or lowerwhois.Contains("registrant") Or lowerwhois.Contains("administrative") Or lowerwhois.Contains("updated") Or lowerwhois.Contains("creation") Or lowerwhois.Contains("expires") Or lowerwhois.Contains("expiration") Then
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='registered'>" & settings.GetText("registered") & "</td> <td><a class='result' href='view.aspx?dom=" & urldomain & "'>" & settings.GetText("view") & "</a></td></tr>"
            found = 1
         End If
      End If

      If found = 0 Then
         If lowerwhois.Contains("not available") Then
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='prohibited'>" & settings.GetText("prohibited") & "</td> <td><a class='result' href='view.aspx?dom=" & urldomain & "'>" & settings.GetText("view") & "</a></td></tr>"
            found = 1
         End If
      End If

      ' Only outcomes from the four checks above, for a text fetched in this call, are stored with
      ' today's date. Timeouts, busy replies and unrecognised texts are not stored, so they are
      ' queried again next time.
      If found = 1 And queried Then
         dc.AddRecord(requestdomain, whois, Today)
      End If

      If found = 0 Then
         If lowerwhois.Contains("timed out") Then
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='otherstatus'>" & settings.GetText("timedout") & "</td> <td></td></tr>"
            found = 1
         End If
      End If

      If found = 0 Then
         If lowerwhois.Contains("server busy") Then
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='otherstatus'>" & settings.GetText("serverbusy") & "</td><td></td></tr>"
            found = 1
         End If
      End If

      ' The query methods return short codes such as "Error1" on failure. That code trims to 6
      ' characters, which is under 30, so it gets the "serverbusy" label, while longer
      ' unrecognised text gets "tryagain".
      If found = 0 Then
         If lowerwhois.Trim().Length < 30 Then
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='otherstatus'>" & settings.GetText("serverbusy") & "</td><td></td></tr>"
         Else
            returnstring = vbLf & "<tr><td class='result'><b>" & htmldomain & "</b></td><td class='otherstatus'>" & settings.GetText("tryagain") & "</td><td></td></tr>"
         End If
      End If

      Return returnstring
   End Function

   ''' <summary>
   ''' Sends the domain followed by CRLF to the given server on the standard whois port 43 and
   ''' collects the reply, turning each line feed into "&lt;br&gt;".
   ''' </summary>
   Protected Function QueryWhoisWithReferral(ByVal whoisserver As String, ByVal requestdomain As String) As String
      Dim c As New Net.Sockets.TcpClient
      Try
         Dim whois As String = ""
         Try
            c.Connect(whoisserver, 43)
         Catch
            c.Close()
            Return "Error1"
         End Try
         Dim s As Net.Sockets.NetworkStream = c.GetStream()
         If s.CanWrite Then
            Dim sendBytes As Byte() = Encoding.UTF8.GetBytes(requestdomain & vbCrLf)
            s.Write(sendBytes, 0, sendBytes.Length)
         Else
            c.Close()
            Return "Error2"
         End If
         If s.CanRead Then
            Dim incoming As String = ""
            Dim buffer() As Byte
            ' Each ReDim gives a new zeroed array. When Read returns 0 at end of stream, buffer(0)
            ' stays 0 and the loop ends.
            Do
               ReDim buffer(c.ReceiveBufferSize)
               Dim count As Integer = s.Read(buffer, 0, c.ReceiveBufferSize)
               incoming = Encoding.UTF8.GetString(buffer, 0, count)
               whois += incoming.Replace(vbLf, "<br>")
            Loop While buffer(0) <> 0
         Else
            c.Close()
            Return "Error3"
         End If
         If whois.Contains("Whois Server:") Then
            ' The group captures the text between "Whois Server:" and the next "<br>". Spaces are
            ' stripped, so " host name<br>" becomes "hostname", and the second server's reply
            ' replaces the first one entirely.
            Dim reg As Match = Regex.Match(whois, "Whois Server:([^<]*)<br>")
            Dim registrar As String = reg.Groups(1).Value

            registrar = registrar.Trim().Replace(" ", "")

            whois = QueryWhoisServer(registrar, requestdomain)
         End If
         c.Close()
         Return whois
      Catch e As Exception
         c.Close()
         Return "server busy"

      End Try
   End Function

   ''' <summary>
   ''' Does the same single exchange as QueryWhoisWithReferral but follows no referral, so at most
   ''' two servers are contacted per domain.
   ''' </summary>
   Protected Function QueryWhoisServer(ByVal whoisserver As String, ByVal requestdomain As String) As String
      Dim c As New Net.Sockets.TcpClient
      Try
         Dim whois As String = ""

         Try
            c.Connect(whoisserver, 43)
         Catch
            c.Close()
            Return "Error4"
         End Try
         Dim s As Net.Sockets.NetworkStream = c.GetStream()

         If s.CanWrite Then
            Dim sendBytes As Byte() = Encoding.UTF8.GetBytes(requestdomain & vbCrLf)
            s.Write(sendBytes, 0, sendBytes.Length)
         Else
            c.Close()
            Return "Error5"
         End If
         If s.CanRead Then
            Dim incoming As String = ""
            Dim buffer() As Byte
            Do
               ReDim buffer(c.ReceiveBufferSize)
               Dim count As Integer = s.Read(buffer, 0, c.ReceiveBufferSize)
               incoming = Encoding.UTF8.GetString(buffer, 0, count)
               whois += incoming.Replace(vbLf, "<br>")
            Loop While buffer(0) <> 0
            c.Close()
            Return whois
         End If
         ' Reached only when the stream cannot be read; the "Error" codes stay distinct so each
         ' failure point can be told apart.
         c.Close()
         Return "Error6"
      Catch e As Exception
         c.Close()
         Return "server busy"
      End Try
   End Function

   ''' <summary>
   ''' Decides from domaininfo.GetDate whether to clear stored records. A value that is "0", is not
   ''' a date, or is earlier than today leads to UpdateDate, DelAll and CompactDatabase in that
   ''' order.
   ''' </summary>
   Protected Sub PurgeExpired()
      Dim todel As Boolean = False
      Dim dc As New domaininfo
      Dim rd As String = dc.GetDate()
      If rd <> "0" Then
         If IsDate(rd) Then

            ' A date of today or later means nothing is purged, and the empty branch leaves todel
            ' False.
            If rd >= Today Then

            Else
               todel = True
            End If
         Else
            todel = True
         End If
      Else
         todel = True
      End If
      If todel Then
         dc.UpdateDate()
         dc.DelAll()
         dc.CompactDatabase()
      End If
   End Sub
End Class
