Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

''' <summary>
''' The hosted page and its database, as run.sh starts them: EDI_URL is the site, EDI_SRC the
''' page's folder (its Web.config and App_Data), EDI_FTP_ROOT the FTP server's root folder.
''' </summary>
Module Site
    ReadOnly Client As New HttpClient With {.BaseAddress = New Uri(Environment.GetEnvironmentVariable("EDI_URL"))}
    ReadOnly Src As String = Environment.GetEnvironmentVariable("EDI_SRC")
    ''' <summary>
    ''' Takes the connectionString of the first &lt;add&gt; element in the site's Web.config, so
    ''' tests use the same database as the page.
    ''' </summary>
    ReadOnly ConnectionString As String = XDocument.Load(Path.Combine(Src, "Web.config")).Descendants("add").First().Attribute("connectionString").Value
    Public ReadOnly FtpRoot As String = Environment.GetEnvironmentVariable("EDI_FTP_ROOT")
    Public ReadOnly AppData As String = Path.Combine(Src, "App_Data")

    ''' <summary>
    ''' Blocks on .Result, so each test call is synchronous.
    ''' </summary>
    Function Fetch(ByVal url As String) As HttpResponseMessage
        Return Client.GetAsync(url).Result
    End Function

    Function GetPage(ByVal url As String) As String
        Return Fetch(url).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the page's form back with its hidden fields, a date, a status and the given fields.</summary>
    Function PostBack(ByVal page As String, ByVal day As Integer, ByVal month As Integer, ByVal year As Integer, ByVal status As Integer, ByVal ParamArray fields As String()) As String
        ' The Integer values become strings on insert. Hidden fields copied from the page, such as
        ' view state, then join the form. Extra pairs come last and override anything with the
        ' same name.
        Dim form As New Dictionary(Of String, String) From {{"RdoDocs_DdlDay", day}, {"RdoDocs_DdlMonth", month}, {"RdoDocs_DdlYear", year}, {"ddl_status", status}}
        ' The pattern expects the attributes in the order type, name, id, value; hidden inputs
        ' written in another order are not copied.
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' fields must hold name/value pairs; an odd count throws when i + 1 passes the end.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Client.PostAsync("EDI.aspx", New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    Function Search(ByVal day As Date, ByVal status As Integer) As String
        Return PostBack(GetPage("EDI.aspx"), day.Day, day.Month, day.Year, status, "btn_search", "Search")
    End Function

    Function Link(ByVal page As String, ByVal pattern As String) As String
        ' pattern is a regular expression, which is why callers escape "?". The capture runs to
        ' the closing quote, so it returns the whole href of the first match.
        Dim m As Match = Regex.Match(page, "href=""(" & pattern & "[^""]*)""")
        Assert.True(m.Success, "no link " & pattern)
        Return m.Groups(1).Value
    End Function

    Function Sql(ByVal text As String, ByVal ParamArray values As Object()) As Object
        Using cnn As New MySqlConnection(ConnectionString), cmd As New MySqlCommand(text, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cnn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Adds a log row for a new document and returns its id and document number.</summary>
    Function AddRow(ByVal supplier As Integer, ByVal status As Integer, ByVal day As Date, ByVal folder As String, Optional ByVal updated As Date = Nothing) As (Id As Integer, Doc As String)
        ' "PO" plus 12 hex characters from a fresh Guid keeps document numbers distinct across
        ' tests.
        Dim doc As String = "PO" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The INSERT returns no rows, so ExecuteScalar yields LAST_INSERT_ID(). An omitted updated
        ' stays Nothing (Date.MinValue) and is replaced by Now.
        Dim id = Sql("INSERT INTO purchasedocument_log (supplier_id, document_number, file_head, file_details, file_folder, log_date, log_status, log_updatedate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7); SELECT LAST_INSERT_ID();",
                     supplier, doc, doc & "_H.txt", doc & "_D.txt", folder, day.Date, status, If(updated = Nothing, Now, updated))
        Return (CInt(id), doc)
    End Function

    Function Status(ByVal id As Integer) As Integer
        Return CInt(Sql("SELECT log_status FROM purchasedocument_log WHERE id=@p0", id))
    End Function

    ''' <summary>Writes a file under App_Data/folder and returns its bytes.</summary>
    Function AddFile(ByVal folder As String, ByVal name As String) As Byte()
        ' Thai text in UTF-8 and CRLF endings make the byte-for-byte checks catch any change of
        ' encoding or line endings in transfer.
        Dim content As Byte() = Text.Encoding.UTF8.GetBytes("HDR|" & name & "|ไทย" & vbCrLf & "LINE|1" & vbCrLf)
        Directory.CreateDirectory(Path.Combine(AppData, folder))
        File.WriteAllBytes(Path.Combine(AppData, folder, name), content)
        Return content
    End Function
End Module
