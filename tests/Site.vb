Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The running site (./start.sh) and the repository's files.
Module Site

    Public ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)

    Private Function FindRoot(ByVal folder As String) As String
        Do Until File.Exists(Path.Combine(folder, "start.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    Public Function GetPage(ByVal page As String) As String
        Return New WebClient().DownloadString("http://127.0.0.1:8080/" & page)
    End Function

    Public Function Post(ByVal method As String, ByVal ParamArray fields() As String) As String
        Dim form As New NameValueCollection
        For i As Integer = 0 To fields.Length - 1 Step 2
            form.Add(fields(i), fields(i + 1))
        Next
        Return Encoding.UTF8.GetString(New WebClient().UploadValues("http://127.0.0.1:8080/ToDecry.asmx/" & method, form))
    End Function

End Module
