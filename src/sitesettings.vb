''' <summary>
''' Reads the whois server for a TLD and the page texts from the files that setting.xml names.
''' </summary>
Public Class sitesettings

    Public Function GetWhoisServer(ByVal tld As String) As String
        Dim servers As Hashtable = New domaininfo().readserver()
        Dim ext As String = tld.ToLower()
        If servers.ContainsKey(ext) Then
            Return servers(ext)
        End If
        Return servers("else")
    End Function

    Public Function GetText(ByVal key As String) As String
        Return New domaininfo().readlang()(key)
    End Function

End Class
