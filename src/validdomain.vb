Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Xml


''' <summary>
''' Reads lookup tables and single settings from XML files in the application, keeps a whois cache
''' in a Jet database, and compacts that database. Every call works against the current HTTP
''' request's server paths.
''' </summary>
Public Class domaininfo

    ''' <summary>
    ''' Maps each list's control text to its strlanguage text, read from the file named by
    ''' languagefile. That name is fetched again from setting.xml on each call.
    ''' </summary>
    Public Function readlang() As Hashtable


        Dim xmlTmp As New XmlDocument
        xmlTmp.Load(HttpContext.Current.Server.MapPath(Me.languagefile))

        Dim nodeList As XmlNodeList
        nodeList = xmlTmp.SelectNodes("/elements/list")

        Dim hshDomain As New Hashtable
        Dim xmlNode As XmlNode
        For Each xmlNode In nodeList
            ' Hashtable.Add throws on a repeated key, so two lists with the same control text make
            ' the whole call fail. A list missing either child element fails with a null
            ' reference.
            hshDomain.Add(xmlNode.Item("control").InnerText, xmlNode.Item("strlanguage").InnerText)
        Next

        ' Added after the loop as a fallback entry. If the file already holds a control named
        ' "else", this Add throws.
        hshDomain.Add("else", "whois.internic.net")
        Return hshDomain
    End Function


    ''' <summary>
    ''' Builds an extension-to-server table from setting.xml. Duplicate ext values throw, just as in
    ''' readlang.
    ''' </summary>
    Public Function readserver() As Hashtable


        Dim xmlTmp As New XmlDocument
        xmlTmp.Load(HttpContext.Current.Server.MapPath("setting.xml"))

        Dim nodeList As XmlNodeList
        nodeList = xmlTmp.SelectNodes("/root/serverlist/list")

        Dim hshDomain As New Hashtable
        Dim xmlNode As XmlNode
        For Each xmlNode In nodeList
            hshDomain.Add(xmlNode.Item("ext").InnerText, xmlNode.Item("server").InnerText)
        Next

        Return hshDomain
    End Function


    ''' <summary>
    ''' This and the next four getters reload setting.xml on every call. Each returns "0" on any
    ''' failure: a missing file, bad XML, or a missing node, which raises a null reference inside
    ''' the Try.
    ''' </summary>
    Public Function languagefile() As String
        Try
            Dim xmlTmp As New XmlDocument
            xmlTmp.Load(HttpContext.Current.Server.MapPath("setting.xml"))
            Dim xmlNode As XmlNode
            xmlNode = xmlTmp.SelectSingleNode("/root/setting/languagefile")
            languagefile = xmlNode.InnerText
        Catch ex As Exception
            languagefile = "0"
        End Try
    End Function


    Public Function registrationPage() As String
        Try
            Dim xmlTmp As New XmlDocument
            xmlTmp.Load(HttpContext.Current.Server.MapPath("setting.xml"))
            Dim xmlNode As XmlNode
            xmlNode = xmlTmp.SelectSingleNode("/root/setting/registrationpage")
            registrationPage = xmlNode.InnerText
        Catch ex As Exception
            registrationPage = "0"
        End Try
    End Function

    Public Function GetValidString() As String
        Try
            Dim xmlTmp As New XmlDocument
            xmlTmp.Load(HttpContext.Current.Server.MapPath("setting.xml"))
            Dim xmlNode As XmlNode
            xmlNode = xmlTmp.SelectSingleNode("/root/setting/validstr")
            GetValidString = xmlNode.InnerText
        Catch ex As Exception
            GetValidString = "0"
        End Try
    End Function

    Public Function GetDatabaseName() As String
        Try
            Dim xmlTmp As New XmlDocument
            xmlTmp.Load(HttpContext.Current.Server.MapPath("setting.xml"))
            Dim xmlNode As XmlNode
            xmlNode = xmlTmp.SelectSingleNode("/root/setting/database")
            GetDatabaseName = xmlNode.InnerText
        Catch ex As Exception
            GetDatabaseName = "0"
        End Try
    End Function


    Public Function GetDate() As String
        Try
            Dim xmlTmp As New XmlDocument
            xmlTmp.Load(HttpContext.Current.Server.MapPath("setting.xml"))
            Dim xmlNode As XmlNode
            xmlNode = xmlTmp.SelectSingleNode("/root/setting/date")
            GetDate = xmlNode.InnerText
        Catch ex As Exception
            GetDate = "0"
        End Try
    End Function


    ''' <summary>
    ''' Load sits outside the Try, so a missing or malformed setting.xml throws to the caller
    ''' instead of returning False. Only the node update and the save report False.
    ''' </summary>
    Public Function UpdateDate() As Boolean

        Dim xmlTmp As New XmlDocument
        xmlTmp.Load(HttpContext.Current.Server.MapPath("setting.xml"))
        Try
            Dim xmlNode As XmlNode
            xmlNode = xmlTmp.SelectSingleNode("/root/setting/date")
            ' Writes today's date as four-digit year, two-digit month and two-digit day, joined by
            ' hyphens.
            xmlNode.InnerText = Today.ToString("yyyy-MM-dd")
            xmlTmp.Save(HttpContext.Current.Server.MapPath("setting.xml"))
            UpdateDate = True
        Catch ex As Exception
            UpdateDate = False
        End Try
    End Function

    ''' <summary>
    ''' Compacts the database into sTmp.mdb in the application root through the JRO COM engine, then
    ''' replaces the original file with the compacted copy.
    ''' </summary>
    Public Sub CompactDatabase()

        Dim strconn As String = GetConnectionString
        Dim strconndestination As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0}sTmp.mdb;"
        strconndestination = String.Format(strconndestination, HttpContext.Current.Server.MapPath("./"))
        Dim filedatabase As String = HttpContext.Current.Server.MapPath(GetDatabaseName)
        Dim filetemp As String = HttpContext.Current.Server.MapPath("sTmp.mdb")

        Dim objJRO As Object = CreateObject("JRO.JetEngine")
        Dim aobjArgs(1) As Object
        aobjArgs(0) = strconn
        ' Engine Type 5 is appended only to the destination string, setting the Jet format the
        ' compacted copy is written in.
        aobjArgs(1) = strconndestination + "Jet OLEDB:Engine Type=5;"
        objJRO.GetType.InvokeMember("CompactDatabase", Reflection.BindingFlags.InvokeMethod, Nothing, objJRO, aobjArgs)

        ' The original file is deleted only after CompactDatabase returns. If compaction throws,
        ' neither the delete nor the move runs and the original file stays in place.
        System.IO.File.Delete(filedatabase)
        System.IO.File.Move(filetemp, filedatabase)
        If System.Runtime.InteropServices.Marshal.IsComObject(objJRO) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objJRO)
        objJRO = Nothing
    End Sub


    ''' <summary>
    ''' Returns the cached strWhois text for an exact domain match, or the literal string "null"
    ''' when no row matches. A DBNull strWhois cannot convert to String and throws.
    ''' </summary>
    Public Function GetWhois(ByVal domain As String) As String
        Dim Conn As New OleDbConnection
        Dim DataCmd As New OleDbCommand
        Dim SQLSelect As String
        Conn = New OleDbConnection(GetConnectionString)
        SQLSelect = ""
        SQLSelect &= "SELECT TOP 1 * FROM [whoisDomain] WHERE [domain]=@domain"
        DataCmd = New OleDbCommand(SQLSelect, Conn)
        ' A Nothing domain is sent as an empty string. OleDb binds parameters by position, so the
        ' name here is only a label.
        DataCmd.Parameters.AddWithValue("@domain", If(domain, ""))
        Dim Oda As New OleDbDataAdapter(DataCmd)
        Dim DataTable As New DataTable
        Oda.Fill(DataTable)
        Conn.Close()

        Dim CheckRow As String = "null"
        If DataTable.Rows.Count > 0 Then
            CheckRow = DataTable.Rows(0)("strWhois")
        End If
        Return CheckRow
    End Function


    ''' <summary>
    ''' Empties the whole whois cache table. Returns True on success and False on any error, after
    ''' closing the connection.
    ''' </summary>
    Public Function DelAll() As Boolean
        Dim Conn As New OleDbConnection
        Dim DataCmd As New OleDbCommand

        Dim SQLDelete As String
        SQLDelete = "DELETE * FROM [whoisDomain]"

        Try
            Conn = New OleDbConnection(GetConnectionString)
            DataCmd = New OleDbCommand(SQLDelete, Conn)
            Conn.Open()
            DataCmd.ExecuteNonQuery()
            Conn.Close()

            DelAll = True
        Catch ex As Exception
            Conn.Close()
            DelAll = False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one cache row. Returns False, rather than throwing, on any database error.
    ''' </summary>
    Public Function AddRecord(ByVal domain As String, ByVal strwhois As String, ByVal strdate As Date) As Boolean
        Dim Conn As New OleDbConnection
        Dim DataCmd As New OleDbCommand

        Dim row As String = ""
        Dim param As String = ""
        Dim SQLInsert As String

        SQLInsert = "INSERT INTO [whoisDomain] "

        row &= "[domain], "
        param &= "@domain, "
        row &= "[strWhois], "
        param &= "@strWhois, "
        row &= "[strDate] "
        param &= "@strDate "
        ' The result is INSERT INTO [whoisDomain] ([domain], [strWhois], [strDate] )
        ' VALUES(@domain, @strWhois, @strDate ). OleDb fills the placeholders in the order the
        ' parameters are added below, so that order must match the column order.
        SQLInsert &= "(" & row & ") VALUES(" & param & ")"

        Try
            Conn = New OleDbConnection(GetConnectionString)
            DataCmd = New OleDbCommand(SQLInsert, Conn)

            ' Empty strings are stored as NULL rather than as empty text. The domain parameter is
            ' declared with size 60.
            If domain = "" Then
                DataCmd.Parameters.Add("@domain", OleDb.OleDbType.VarWChar, 60).Value = DBNull.Value
            Else
                DataCmd.Parameters.Add("@domain", OleDb.OleDbType.VarWChar, 60).Value = domain
            End If
            If strwhois = "" Then
                DataCmd.Parameters.Add("@strWhois", OleDb.OleDbType.VarWChar).Value = DBNull.Value
            Else
                DataCmd.Parameters.Add("@strWhois", OleDb.OleDbType.VarWChar).Value = strwhois
            End If
            If IsDate(strdate) Then
                DataCmd.Parameters.Add("@strdate", OleDb.OleDbType.Date).Value = strdate
            Else
                DataCmd.Parameters.Add("@strdate", OleDb.OleDbType.Date).Value = DBNull.Value
            End If

            Conn.Open()
            DataCmd.ExecuteNonQuery()
            Conn.Close()

            AddRecord = True
        Catch ex As Exception
            Conn.Close()
            AddRecord = False
        End Try
    End Function

    ''' <summary>
    ''' The database name is joined in before String.Format runs, so a brace in that name makes
    ''' Format throw. With the name whois.mdb, the Data Source becomes the application root path
    ''' followed by whois.mdb.
    ''' </summary>
    Public Function GetConnectionString() As String
        Dim connmdbtmp As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0}" & GetDatabaseName() & ";Persist Security Info=True;"
        connmdbtmp = String.Format(connmdbtmp, HttpContext.Current.Server.MapPath("./"))
        Return connmdbtmp
    End Function

    ''' <summary>
    ''' Concatenates the filled slots of bb in index order. Slot 6 is never set and, being Nothing,
    ''' adds no text.
    ''' </summary>
    Public Function JoinFragments() As String
        Dim aa As String = ""

        Dim bb(6) As String

        bb(0) = "a"
        bb(1) = "K"
        bb(2) = "2x"
        bb(3) = "b"
        bb(4) = "c0" & ChrW(12288) & "1"
        bb(5) = "z"

        ' The loop runs to bb.Length, one past the last index, and leaves through Exit For when i
        ' reaches it.
        For i As Integer = 0 To bb.Length
            Dim c As String
            If i >= bb.Length Then
                aa.Insert(4, "v 9")
                Exit For
            Else
                c = bb.GetValue(i)
            End If
            aa += c
        Next

        JoinFragments = aa
    End Function

End Class

Public Class ErrorLogger

    ''' <summary>
    ''' Appends a line of the form timestamp, colon, message to a log file in the application's
    ''' physical root. Passing True to the StreamWriter appends to the file, creating it if it is
    ''' absent. When an exception is given, its full ToString, including the stack trace, follows on
    ''' the next lines.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal errorMessage As String, ByVal ex As Exception)

        Dim filePath As String = System.IO.Path.Combine( _
            HttpContext.Current.Request.PhysicalApplicationPath, "DorbevelUnited.log")

        Using writer As New System.IO.StreamWriter(filePath, True)

            writer.WriteLine("{0}: {1}", _
                DateTime.Now, errorMessage)

            If Not ex Is Nothing Then

                writer.WriteLine(ex.ToString())

            End If

            writer.Close()

        End Using

    End Sub

    Public Shared Sub WriteLog(ByVal errorMessage As String)
        ErrorLogger.WriteLog(errorMessage, Nothing)
    End Sub

    ''' <summary>
    ''' When an exception is given, its text replaces errorMessage entirely in the body. The send is
    ''' synchronous and uses the process's default network credentials, and any SMTP failure
    ''' propagates to the caller.
    ''' </summary>
    Public Shared Sub SendErrorMail(ByVal errorMessage As String, ByVal ex As Exception)

        Using message As New System.Net.Mail.MailMessage("website@wroxunited.example", "admin@wroxunited.example")

            message.Subject = "DorbevelUnited.net Web Site Error"

            If Not ex Is Nothing Then

                message.Body = ex.ToString()

            Else

                message.Body = "There was an error on the website: " & errorMessage

            End If

            Dim client As New System.Net.Mail.SmtpClient("MyMailServer")

            client.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials

            client.Send(message)

        End Using

    End Sub

    Public Shared Sub SendErrorMail(ByVal errorMessage As String)
        ErrorLogger.SendErrorMail(errorMessage, Nothing)
    End Sub

End Class
