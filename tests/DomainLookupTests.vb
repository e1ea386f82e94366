Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' Lookups through default.aspx against the whois stand-ins (stubs/whois).
Public Class DomainLookupTests

    Private Shared Function Lookup(ByVal domain As String) As String
        Return GetPage("default.aspx?dom=" & domain)
    End Function

    <Fact>
    Public Sub SearchPageShowsRegisteredAndUnregisteredDomains()
        Dim registered As String = Lookup("dorbevel.com")
        Assert.Contains("<td class='registered'>Registered</td>", registered)
        Assert.Contains("href='view.aspx?dom=dorbevel.com'", registered)
        Dim unregistered As String = Lookup("nosuchname.com")
        Assert.Contains("<td class='unregistered'>Available</td>", unregistered)
        Assert.Contains("href='https://registrar.example/order.aspx?dom=nosuchname.com'", unregistered)
    End Sub

    <Theory>
    <InlineData("reserved.com", "<td class='reserved'>Reserved</td>")>
    <InlineData("banned.com", "<td class='prohibited'>Not available</td>")>
    <InlineData("slow.com", ">Timed out<")>
    <InlineData("busy.com", ">Server busy<")>
    <InlineData("limited.com", ">Server busy<")>
    <InlineData("swamped.com", ">Server busy<")>
    <InlineData("example.org", ">Server busy<")>
    <InlineData("odd.com", ">Please try again<")>
    Public Sub RepliesAreClassified(ByVal domain As String, ByVal row As String)
        Assert.Contains(row, Lookup(domain))
    End Sub

    <Fact>
    Public Sub DefiniteRepliesAreCachedForTheView()
        Lookup("dorbevel.com")
        Lookup("busy.com")
        Assert.Contains("Registrant: Dorbevel United Football Club" & vbCr & "<br>", GetPage("view.aspx?dom=dorbevel.com"))
        Assert.DoesNotContain("server busy", GetPage("view.aspx?dom=busy.com"))
    End Sub

    <Fact>
    Public Sub AnExpiredDateEmptiesTheCache()
        Dim settings As String = Path.Combine(Root, "src", "setting.xml")
        Lookup("dorbevel.com")
        Dim yesterday As String = Today.AddDays(-1).ToString("yyyy-MM-dd")
        File.WriteAllText(settings, Regex.Replace(File.ReadAllText(settings), "<date>.*</date>", "<date>" & yesterday & "</date>"))
        Lookup("reserved.com")
        Assert.Contains("<date>" & Today.ToString("yyyy-MM-dd") & "</date>", File.ReadAllText(settings))
        Assert.DoesNotContain("Dorbevel", GetPage("view.aspx?dom=dorbevel.com"))
        Assert.Contains("reserved list", GetPage("view.aspx?dom=reserved.com"))
        Assert.False(File.Exists(Path.Combine(Root, "src", "sTmp.mdb")))
    End Sub

End Class
