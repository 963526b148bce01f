Imports System.Globalization
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The page's jobs through the hosted site: listing, search, status filter, sending to the FTP
''' server and downloading. Each test adds its own log rows and files under App_Data/folder.
''' </summary>
Public Class EdiTests
    Implements IDisposable

    ''' <summary>
    ''' FailedAlert stops before the closing quote because failed sends add an error message after
    ''' this text. The alert then closes with "');", as the regex check in the region password test
    ''' shows.
    ''' </summary>
    Const SentAlert As String = "alert('!! ระบบส่งข้อมูลเรียบร้อยแล้ว');"
    Const FailedAlert As String = "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder. Dispose
    ''' removes that folder from App_Data with everything in it.
    ''' </summary>
    ReadOnly folder As String = "test" & Guid.NewGuid().ToString("N")

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Path.Combine(AppData, folder)) Then Directory.Delete(Path.Combine(AppData, folder), True)
    End Sub

    ''' <summary>
    ''' Captures the gif name in the cell just before the cell holding doc. A failed match yields an
    ''' empty string, so a missing row shows up as an inequality rather than an exception.
    ''' </summary>
    Private Shared Function Icon(ByVal page As String, ByVal doc As String) As String
        Return Regex.Match(page, "BackOffice/(\w+)\.gif"" ></td><td>" & doc & "<").Groups(1).Value
    End Function

    ''' <summary>
    ''' Takes the send link for one row from a fresh list page. The trailing "&amp;" stops log_id=12
    ''' from matching a link for log_id=123.
    ''' </summary>
    Private Shared Function SendLink(ByVal action As Integer, ByVal id As Integer) As String
        Return Link(GetPage("EDI.aspx"), "EDI.aspx\?action=" & action & "&log_id=" & id & "&")
    End Function

    <Fact>
    Sub FirstLoadListsTodaysNewRowsNewestFirst()
        ' Backdating by five minutes gives this row the earlier update time, which makes the
        ' newest-first check meaningful.
        Dim older = AddRow(161, 0, Today, folder, Now.AddMinutes(-5))
        Dim newer = AddRow(7, 0, Today, folder)
        Dim sent = AddRow(161, 1, Today, folder)
        Dim yesterday = AddRow(161, 0, Today.AddDays(-1), folder)
        Dim page = GetPage("EDI.aspx")

        Assert.Contains($"selected=""selected"" value=""{Today.Day}"">{Today.Day}<", page)
        ' The month text is checked against the invariant (English) month name.
        Assert.Contains($"selected=""selected"" value=""{Today.Month}"">{Today.ToString("MMMM", CultureInfo.InvariantCulture)}<", page)
        Assert.Contains($"selected=""selected"" value=""{Today.Year}"">{Today.Year}<", page)
        ' On first load the status filter defaults to value 0.
        Assert.Contains("selected=""selected"" value=""0"">", page)
        Assert.Equal("new_icon", Icon(page, older.Doc))
        ' Supplier 161 gets action 1 with both the header and the detail file, while supplier 7
        ' (checked below) gets action 2 and only a header download.
        Assert.Contains($"href=""EDI.aspx?action=1&log_id={older.Id}&file_header={older.Doc}_H.txt&file_detail={older.Doc}_D.txt&file_folder={folder}""", page)
        Assert.Contains($"href=""DownloadFile.aspx?file_name={older.Doc}_H.txt&file_folder={folder}""", page)
        Assert.Contains($"href=""DownloadFile.aspx?file_name={older.Doc}_D.txt&file_folder={folder}""", page)
        Assert.Contains($"href=""EDI.aspx?action=2&log_id={newer.Id}&", page)
        Assert.Contains($"href=""DownloadFile.aspx?file_name={newer.Doc}_H.txt&file_folder={folder}""", page)
        Assert.DoesNotContain($"DownloadFile.aspx?file_name={newer.Doc}_D.txt", page)
        Assert.True(page.IndexOf(newer.Doc) < page.IndexOf(older.Doc), "newest update first")
        Assert.DoesNotContain(sent.Doc, page)
        Assert.DoesNotContain(yesterday.Doc, page)
    End Sub

    <Fact>
    Sub SearchListsEveryStatusOfTheChosenDay()
        ' A day a year back cannot match the first-load default. Status -1 lists every status, and
        ' each gets its own icon: 0 gives new_icon, 1 gives checkbl and 99 gives crossbl.
        Dim day As New Date(Today.Year - 1, 3, 10)
        Dim fresh = AddRow(161, 0, day, folder)
        Dim sent = AddRow(7, 1, day, folder)
        Dim failed = AddRow(7, 99, day, folder)
        Dim nextDay = AddRow(7, 0, day.AddDays(1), folder)
        Dim page = Search(day, -1)

        Assert.Equal("new_icon", Icon(page, fresh.Doc))
        Assert.Equal("checkbl", Icon(page, sent.Doc))
        Assert.Equal("crossbl", Icon(page, failed.Doc))
        Assert.DoesNotContain(nextDay.Doc, page)
    End Sub

    <Fact>
    Sub ChangingTheStatusFilterRelists()
        Dim fresh = AddRow(161, 0, Today, folder)
        Dim failed = AddRow(161, 99, Today, folder)
        Dim first = GetPage("EDI.aspx")
        Assert.Contains(fresh.Doc, first)
        Assert.DoesNotContain(failed.Doc, first)

        ' Setting __EVENTTARGET to ddl_status mimics the list's automatic postback without
        ' pressing Search.
        Dim page = PostBack(first, Today.Day, Today.Month, Today.Year, 99, "__EVENTTARGET", "ddl_status")
        Assert.Contains(failed.Doc, page)
        Assert.DoesNotContain(fresh.Doc, page)
    End Sub

    <Fact>
    Sub AnImpossibleDateShowsIncorrectDateValue()
        ' February 31 does not exist in any year, so the page must reject the date rather than
        ' search.
        Dim page = PostBack(GetPage("EDI.aspx"), 31, 2, Today.Year, -1, "btn_search", "Search")
        Assert.Contains("<span id=""results"">incorrect date value</span>", page)
    End Sub

    <Fact>
    Sub SendingASupplier161DocumentPutsBothFilesOnTheServer()
        Dim row = AddRow(161, 0, Today, folder)
        Dim header = AddFile(folder, row.Doc & "_H.txt")
        Dim detail = AddFile(folder, row.Doc & "_D.txt")

        Assert.Contains(SentAlert, GetPage(SendLink(1, row.Id)))
        ' Files from supplier 161 land in the FTP root's "po" folder.
        Assert.Equal(header, File.ReadAllBytes(Path.Combine(FtpRoot, "po", row.Doc & "_H.txt")))
        Assert.Equal(detail, File.ReadAllBytes(Path.Combine(FtpRoot, "po", row.Doc & "_D.txt")))
        Assert.Equal("checkbl", Icon(Search(Today, -1), row.Doc))
    End Sub

    <Fact>
    Sub SendingAnotherSuppliersDocumentPutsTheHeaderIntoItsFolder()
        Dim row = AddRow(7, 0, Today, folder)
        Dim header = AddFile(folder, row.Doc & "_H.txt")
        AddFile(folder, row.Doc & "_D.txt")
        ' Other suppliers upload into a folder with the App_Data folder's name, so it must exist
        ' on the FTP server first.
        Directory.CreateDirectory(Path.Combine(FtpRoot, folder))

        Assert.Contains(SentAlert, GetPage(SendLink(2, row.Id)))
        Assert.Equal(header, File.ReadAllBytes(Path.Combine(FtpRoot, folder, row.Doc & "_H.txt")))
        Assert.False(File.Exists(Path.Combine(FtpRoot, folder, row.Doc & "_D.txt")))
        Assert.Equal(1, Status(row.Id))
    End Sub

    <Fact>
    Sub AFailedTransferMarksTheRowFailed()
        Dim row = AddRow(161, 0, Today, folder)
        AddFile(folder, row.Doc & "_H.txt")
        AddFile(folder, row.Doc & "_D.txt")
        Dim link = SendLink(1, row.Id)
        ' ExecuteScalar reads the first row's setting. Inserting "wrong" after ",p=" spoils the
        ' password, and the Finally block restores it even when GetPage throws. That keeps later
        ' tests from running with a bad setting.
        Dim setting = Sql("SELECT PropertyTextValue FROM ProgramPropertyValue")
        Sql("UPDATE ProgramPropertyValue SET PropertyTextValue=REPLACE(@p0, ',p=', ',p=wrong')", setting)
        Dim page As String
        Try
            page = GetPage(link)
        Finally
            Sql("UPDATE ProgramPropertyValue SET PropertyTextValue=@p0", setting)
        End Try

        Assert.Contains(FailedAlert, page)
        Assert.Equal(99, Status(row.Id))
        Assert.NotEmpty(CStr(Sql("SELECT log_error FROM purchasedocument_log WHERE id=@p0", row.Id)))
        Assert.Equal("crossbl", Icon(Search(Today, -1), row.Doc))
    End Sub

    <Fact>
    Sub AFolderOutsideAppDataSendsNothing()
        ' "../" points outside App_Data, so nothing is sent and the row keeps status 0 instead of
        ' being marked 99.
        Dim row = AddRow(161, 0, Today, "../")
        Assert.Contains(FailedAlert, GetPage(SendLink(1, row.Id)))
        Assert.Equal(0, Status(row.Id))
    End Sub

    <Fact>
    Sub AnEmptyOrWrongRegionPasswordSendsNothing()
        Dim row = AddRow(7, 0, Today, folder)
        AddFile(folder, row.Doc & "_H.txt")
        Dim link = SendLink(2, row.Id)
        Dim password = Sql("SELECT ftppassword FROM productregion")
        Try
            ' An empty password stops before any transfer and leaves status 0. A wrong one reaches
            ' the server, fails, and sets status 99.
            Sql("UPDATE productregion SET ftppassword=''")
            Assert.Contains("กรุณาตรวจสอบการตั้งค่า FTP", GetPage(link))
            Assert.Equal(0, Status(row.Id))

            Sql("UPDATE productregion SET ftppassword='wrong'")
            Assert.Matches(Regex.Escape(FailedAlert) & " [^']+'\);", GetPage(link))
            Assert.Equal(99, Status(row.Id))
        Finally
            Sql("UPDATE productregion SET ftppassword=@p0", password)
        End Try
    End Sub

    <Fact>
    Sub AnExceptionWhileLoadingEndsInTheFailureAlert()
        ' A non-numeric log_id makes loading throw. The page must still render the failure alert
        ' with an empty results span.
        Dim page = GetPage($"EDI.aspx?action=1&log_id=x&file_header=a.txt&file_detail=b.txt&file_folder={folder}")
        Assert.Contains(FailedAlert, page)
        Assert.Contains("<span id=""results""></span>", page)
    End Sub

    <Fact>
    Sub AListedFileDownloadsAndNothingOutsideAppDataDoes()
        Dim row = AddRow(7, 0, Today, folder)
        Dim header = AddFile(folder, row.Doc & "_H.txt")
        Dim response = Fetch(Link(GetPage("EDI.aspx"), "DownloadFile.aspx\?file_name=" & row.Doc & "_H.txt&"))

        Assert.Equal(header, response.Content.ReadAsByteArrayAsync().Result)
        Assert.Equal(row.Doc & "_H.txt", response.Content.Headers.ContentDisposition.FileName)
        ' Reaching Web.config through "../" gets a 404, not the file.
        Assert.Equal(HttpStatusCode.NotFound, Fetch("DownloadFile.aspx?file_name=Web.config&file_folder=../").StatusCode)
    End Sub
End Class
