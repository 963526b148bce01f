' Lists the purchase-document log rows for a chosen date and status as HTML table rows, and
' handles the send links that those rows carry. Page_Load opens the MySQL connection in objCnn,
' which every later query uses. On a GET with an action parameter, it passes the row's file names
' to one of two sendDataToFTPServer overloads; these call the Documents FTP helper and write
' status 1 or 99 back to that log row. Page_Load then fills the date dropdowns with today's date
' and renders the list through getElectronicDataInterchange, which the search button and the
' status filter also call on postback. Both overloads check IsInsideAppData before any transfer.
Imports System.Data
Imports System.Text
Imports POSMySQL.POSControl
Imports ClsWebInventory
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MySql.Data.MySqlClient

Partial Public Class Inventory_EDI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Database helper used for every List and sqlExecute call on this page.
    ''' </summary>
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Replaced by a fresh connection at the start of each request in Page_Load, so handlers that
    ''' run later in the same request reuse it.
    ''' </summary>
    Dim objCnn As New MySql.Data.MySqlClient.MySqlConnection
    ''' <summary>
    ''' Language passed to the Shops.DropDownListDate lists, which supply the day, month and year
    ''' item texts.
    ''' </summary>
    Dim LangID As Integer = 2

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Opened before the IsPostBack test, so postbacks from the search button and status
            ' filter also get a live connection.
            objCnn = objDB.EstablishConnection()
            ' The send actions arrive as GET links built by getElectronicDataInterchange. Reloading
            ' such a URL runs the send again and rewrites the log row.
            If Not IsPostBack Then
                If (Request.QueryString("action") IsNot Nothing) Then
                    ' Action 1 comes from rows whose supplier_id is "161", which carry separate
                    ' header and detail files.
                    If Request.QueryString("action") = 1 Then
                        Dim file_header As String = ""
                        Dim file_detail As String = ""
                        Dim file_folder As String = ""
                        Dim result_header As Boolean = False
                        Dim result_detail As Boolean = False
                        Dim result_text As String = ""
                        file_header = Request.QueryString("file_header")
                        file_detail = Request.QueryString("file_detail")
                        file_folder = Request.QueryString("file_folder")
                        ' Both calls update the same log_id row, so the detail call's status and
                        ' time overwrite the header's. The alert reports success only when both
                        ' return True.
                        result_header = sendDataToFTPServer(file_folder, file_header, result_text)
                        result_detail = sendDataToFTPServer(file_folder, file_detail, result_text)
                        If result_header And result_detail Then
                            ClientScript.RegisterStartupScript(Me.[GetType](), "myalert", "alert('!! ระบบส่งข้อมูลเรียบร้อยแล้ว');", True)
                        Else
                            ClientScript.RegisterStartupScript(Me.[GetType](), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ');", True)
                        End If
                    ElseIf Request.QueryString("action") = 2 Then 'ส่งข้อมูลผ่าน FTP
                        Dim file_header As String = ""
                        Dim file_detail As String = ""
                        Dim file_folder As String = ""
                        Dim result_header As Boolean = False
                        Dim result_text As String = ""
                        ' Action 2 takes its FTP server, user and password from the productregion
                        ' row with regionid 1 instead of from the program property.
                        Dim dt_po As New Data.DataTable
                        Dim MAINftp_server As String = ""
                        Dim MAINftp_user As String = ""
                        Dim MAINftp_pass As String = ""
                        dt_po = objDB.List("SELECT ip_connection,ftpusername,ftppassword FROM productregion WHERE  regionid=1", objCnn)
                        file_header = Request.QueryString("file_header")
                        file_detail = Request.QueryString("file_detail")
                        file_folder = Request.QueryString("file_folder")
                        ' If the query returns no row, Rows(0) throws and the outer Catch shows
                        ' the failure alert, which also skips the list rendering below.
                        If Not IsDBNull(dt_po.Rows(0)("ftpusername")) Then
                            MAINftp_user = CType(dt_po.Rows(0)("ftpusername"), String)
                        End If
                        If Not IsDBNull(dt_po.Rows(0)("ip_connection")) Then
                            MAINftp_server = CType(dt_po.Rows(0)("ip_connection"), String)
                        End If
                        If Not IsDBNull(dt_po.Rows(0)("ftppassword")) Then
                            MAINftp_pass = CType(dt_po.Rows(0)("ftppassword"), String)
                        End If

                        ' Any empty setting skips the transfer entirely, so the log row keeps its
                        ' previous status.
                        If MAINftp_server <> "" And MAINftp_user <> "" And MAINftp_pass <> "" Then
                            ' file_folder is passed as both the local App_Data subfolder and the
                            ' remote folder. Only the header file is sent on this path.
                            result_header = sendDataToFTPServer(file_folder, file_header, MAINftp_server, MAINftp_user, MAINftp_pass, file_folder, result_text)
                            If result_header Then
                                ClientScript.RegisterStartupScript(Me.[GetType](), "myalert", "alert('!! ระบบส่งข้อมูลเรียบร้อยแล้ว');", True)
                            Else
                                ' result_text comes back ByRef from the overload, so the helper's
                                ' error text appears in the alert.
                                ClientScript.RegisterStartupScript(Me.[GetType](), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ " & result_text & "');", True)
                            End If
                        Else
                            ClientScript.RegisterStartupScript(Me.[GetType](), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ กรุณาตรวจสอบการตั้งค่า FTP อีกครั้ง.');", True)
                        End If
                    End If
                End If

                ' Status 0 is the filter value the list query uses when the page first loads; -1
                ' would drop the status condition.
                ddl_status.SelectedValue = 0


                ' Passing 0 loads every item, so the SelectedValue assignments below can pick
                ' today's day, month and year.
                ShowDay(0)
                ShowMonth(0)
                ShowYear(0)

                RdoDocs_DdlDay.SelectedValue = Now.Day
                RdoDocs_DdlMonth.SelectedValue = Now.Month
                RdoDocs_DdlYear.SelectedValue = Now.Year

                ' results receives raw table-row markup built by getElectronicDataInterchange.
                results.Text = getElectronicDataInterchange()
            End If
        Catch ex As Exception
            ClientScript.RegisterStartupScript(Me.[GetType](), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ');", True)
        End Try
    End Sub
    Function getElectronicDataInterchange() As String
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim wh_log_status As String = ""
        'EDI

        Dim startDate As DateTime
        Try
            ' An impossible combination throws and is reported as text. For example, day 31 with
            ' month 2 makes the DateTime constructor fail, so the page shows "incorrect date
            ' value" instead of rows.
            startDate = New DateTime(RdoDocs_DdlYear.SelectedValue, RdoDocs_DdlMonth.SelectedValue, RdoDocs_DdlDay.SelectedValue)
        Catch ex As Exception
            Return "incorrect date value"
        End Try

        ' -1 means all statuses; any other value adds an exact log_status match.
        If ddl_status.SelectedValue <> -1 Then
            wh_log_status = " AND log_status=" & ddl_status.SelectedValue
        End If

        ' Rows are matched on a single day and come back with the most recently updated first.
        sql = "SELECT * FROM purchasedocument_log WHERE log_date=" & CLRUtility.Utilitys.FormatDate(startDate) & wh_log_status & " ORDER BY log_updatedate DESC ;"
        dt = objDB.List(sql, objCnn)

        Dim sb As New StringBuilder()
        ' The icons follow the status codes written by sendDataToFTPServer: 1 for a successful
        ' send, 99 for a failed one, and 0 for a new row.
        Dim image_status As String = "new_icon.gif"
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                If dt.Rows(i)("log_status") = 1 Then
                    image_status = "checkbl.gif"
                ElseIf dt.Rows(i)("log_status") = 99 Then
                    image_status = "crossbl.gif"
                ElseIf dt.Rows(i)("log_status") = 0 Then
                    image_status = "new_icon.gif"
                End If

                ' Supplier "161" rows get two download links and an action=1 send link. All other
                ' rows get only the header link and an action=2 link. Both links carry the row id
                ' as log_id, which the send methods use to update this row.
                If dt.Rows(i)("supplier_id") = "161" Then
                    ' The numbering is i + 1, so the first row shows "1.". The confirm dialog
                    ' cancels the navigation when the user declines.
                    sb.Append("<tr><td align=""center"">" & i + 1 & ".</td><td align=""center""><img src=""../images/BackOffice/" & image_status & """ ></td><td>" & dt.Rows(i)("document_number") & "</td><td><div><a href=""DownloadFile.aspx?file_name=" & dt.Rows(i)("file_head") & "&file_folder=" & dt.Rows(i)("file_folder") & """>" & dt.Rows(i)("file_head") & "</a></div><div><a href=""DownloadFile.aspx?file_name=" & dt.Rows(i)("file_details") & "&file_folder=" & dt.Rows(i)("file_folder") & """>" & dt.Rows(i)("file_details") & "</a></div></td><td align=""center""><a title=""SEND FILE"" href=""EDI.aspx?action=1&log_id=" & dt.Rows(i)("id") & "&file_header=" & dt.Rows(i)("file_head") & "&file_detail=" & dt.Rows(i)("file_details") & "&file_folder=" & dt.Rows(i)("file_folder") & """ onClick=""javascript:return confirm('คุณต้องการส่งเอกสารสังซื่อไปยังผู้จัดจำหน่ายใช่หรือไม่')""><img src=""../images/BackOffice/files_import.gif"" ></a></td></tr>")
                Else
                    sb.Append("<tr><td align=""center"">" & i + 1 & ".</td><td align=""center""><img src=""../images/BackOffice/" & image_status & """ ></td><td>" & dt.Rows(i)("document_number") & "</td><td><div><a href=""DownloadFile.aspx?file_name=" & dt.Rows(i)("file_head") & "&file_folder=" & dt.Rows(i)("file_folder") & """>" & dt.Rows(i)("file_head") & "</a></div></td><td align=""center""><a title=""SEND FILE"" href=""EDI.aspx?action=2&log_id=" & dt.Rows(i)("id") & "&file_header=" & dt.Rows(i)("file_head") & "&file_detail=" & dt.Rows(i)("file_details") & "&file_folder=" & dt.Rows(i)("file_folder") & """ onClick=""javascript:return confirm('คุณต้องการส่งเอกสารสังซื่อไปยังผู้จัดจำหน่ายใช่หรือไม่')""><img src=""../images/BackOffice/files_import.gif"" ></a></td></tr>")
                End If


            Next

        End If
        ' Returns an empty string when no log rows match, which leaves the results control blank.
        Return sb.ToString
    End Function
    ''' <summary>
    ''' With 0, every day from the source list is added. With any other value, only the first item
    ''' whose Value equals it is added. If nothing matches, the dropdown is left empty.
    ''' </summary>
    Sub ShowDay(selDay As Integer)
        Dim tmpDay As List(Of DropDownListDate_Data)
        Dim ddlD As System.Web.UI.WebControls.ListItem
        RdoDocs_DdlDay.Items.Clear()
        ' If the source list is empty, the dropdown stays cleared.
        tmpDay = Shops.DropDownListDate.Day(LangID)
        If tmpDay.Count > 0 Then
            If selDay = 0 Then
                For i = 0 To tmpDay.Count - 1
                    ddlD = New System.Web.UI.WebControls.ListItem
                    ddlD.Text = tmpDay.Item(i).Text
                    ddlD.Value = tmpDay.Item(i).Value
                    RdoDocs_DdlDay.Items.Add(ddlD)
                Next
            Else
                For i = 0 To tmpDay.Count - 1
                    If selDay = tmpDay.Item(i).Value Then
                        ddlD = New System.Web.UI.WebControls.ListItem
                        ddlD.Text = tmpDay.Item(i).Text
                        ddlD.Value = tmpDay.Item(i).Value
                        RdoDocs_DdlDay.Items.Add(ddlD)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same rule as ShowDay: 0 loads all months, and any other value keeps at most the one matching
    ''' month.
    ''' </summary>
    Sub ShowMonth(selMonth As Integer)
        Dim tmpMonth As List(Of DropDownListDate_Data)
        Dim ddlM As System.Web.UI.WebControls.ListItem
        RdoDocs_DdlMonth.Items.Clear()
        tmpMonth = Shops.DropDownListDate.Month(LangID)
        If tmpMonth.Count > 0 Then
            If selMonth = 0 Then
                For i = 0 To tmpMonth.Count - 1
                    ddlM = New System.Web.UI.WebControls.ListItem
                    ddlM.Text = tmpMonth.Item(i).Text
                    ddlM.Value = tmpMonth.Item(i).Value
                    RdoDocs_DdlMonth.Items.Add(ddlM)
                Next
            Else
                For i = 0 To tmpMonth.Count - 1
                    If selMonth = tmpMonth.Item(i).Value Then
                        ddlM = New System.Web.UI.WebControls.ListItem
                        ddlM.Text = tmpMonth.Item(i).Text
                        ddlM.Value = tmpMonth.Item(i).Value
                        RdoDocs_DdlMonth.Items.Add(ddlM)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same rule as ShowDay, using the year list built with LangID and the argument 3.
    ''' </summary>
    Sub ShowYear(selYear As Integer)
        Dim tmpYear As List(Of DropDownListDate_Data)
        Dim ddlY As System.Web.UI.WebControls.ListItem
        RdoDocs_DdlYear.Items.Clear()
        tmpYear = Shops.DropDownListDate.Year(LangID, 3)
        If tmpYear.Count > 0 Then
            If selYear = 0 Then
                For i = 0 To tmpYear.Count - 1
                    ddlY = New System.Web.UI.WebControls.ListItem
                    ddlY.Text = tmpYear.Item(i).Text
                    ddlY.Value = tmpYear.Item(i).Value
                    RdoDocs_DdlYear.Items.Add(ddlY)
                Next
            Else
                For i = 0 To tmpYear.Count - 1
                    If selYear = tmpYear.Item(i).Value Then
                        ddlY = New System.Web.UI.WebControls.ListItem
                        ddlY.Text = tmpYear.Item(i).Text
                        ddlY.Value = tmpYear.Item(i).Value
                        RdoDocs_DdlYear.Items.Add(ddlY)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list with the current date and status choices.
    ''' </summary>
    Protected Sub ddl_status_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddl_status.SelectedIndexChanged
        results.Text = getElectronicDataInterchange()
    End Sub

    ''' <summary>
    ''' Reads the FTP settings from one ProgramPropertyValue row, runs the transfer, checks the file
    ''' size and records the outcome on the log row named by the log_id query value.
    ''' </summary>
    Function sendDataToFTPServer(ByVal file_folder As String, ByVal file_name As String, ByVal result_text As String) As Boolean
        Dim result_flag As Boolean
        Dim ftp_url As String
        'var
        Dim local_folder As String
        Dim ftp_server As String
        Dim ftp_folder As String
        Dim ftp_user As String
        Dim ftp_pass As String
        Dim dt As New Data.DataTable
        'FTP Setting
        ftp_server = ""
        ftp_folder = ""
        ftp_user = ""
        ftp_pass = ""
        'Get Param Value
        Dim log_id As Integer
        Dim send_detail_str As String
        Dim detail_array As String()
        Dim send_data As String() = Nothing
        Dim t_value As String = ""


        ' A log_id that is not numeric throws here, and Page_Load's Catch reports the failure.
        log_id = Request.QueryString("log_id")

        ' The PropertyTextValue is read as comma-separated entries. Entries 1 to 4 are "key=value"
        ' pairs whose values are, in order, server, user, password and folder; entry 0 is ignored.
        dt = objDB.List("SELECT *  FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=17 AND KeyID=1", objCnn)
        If Not IsDBNull(dt.Rows(0)("PropertyTextValue")) Then
            t_value = CType(dt.Rows(0)("PropertyTextValue"), String)

            ' The value needs a comma after position 0, otherwise the settings stay empty. For
            ' example, "x,s=host,u=name,p=pw,f=dir" gives ftp_server "host", ftp_user "name",
            ' ftp_pass "pw" and ftp_folder "dir/". Keys are not checked, only positions.
            If t_value.IndexOf(",") > 0 Then
                send_data = t_value.Split(",")
                send_detail_str = send_data(1)
                detail_array = send_detail_str.Split("=")
                ftp_server = detail_array(1)

                send_detail_str = send_data(2)
                detail_array = send_detail_str.Split("=")
                ftp_user = detail_array(1)

                send_detail_str = send_data(3)
                detail_array = send_detail_str.Split("=")
                ftp_pass = detail_array(1)

                send_detail_str = send_data(4)
                detail_array = send_detail_str.Split("=")
                ftp_folder = detail_array(1) & "/"

            End If

        End If

        result_flag = False
        ' If any setting is empty or the path leaves App_Data, the method returns False without
        ' writing to the log row.
        If ftp_server <> "" And ftp_user <> "" And ftp_pass <> "" And ftp_folder <> "" And IsInsideAppData(file_folder, file_name) Then
            ftp_url = "ftp://" & ftp_server & "/"
            local_folder = Server.MapPath("~/App_Data//" & file_folder & "/")
            If Documents.Document_GetFileFromFTP(ftp_url, ftp_folder, ftp_user, ftp_pass, file_name, local_folder, Documents.FTPOption.FTP_DEFAULT, result_text) Then
                ' ตรวจสอบขนาด File ที่โอนถ้าเป็น 0 ให้ทำสำเนาใหม่
                Dim file_size As Long
                Dim ftp_file_size As Long
                Dim file_info As IO.FileInfo = New IO.FileInfo(Server.MapPath("~/App_Data//" & file_folder & "/" & file_name))
                file_size = file_info.Length
                ftp_file_size = Documents.Document_GetFileSizeFromFTP(ftp_url, ftp_folder, ftp_user, ftp_pass, file_name, ftp_url)
                ' When the local file length differs from the size reported for the remote file,
                ' the transfer runs once more. That second call alone decides between status 1 and
                ' status 99.
                If file_size <> ftp_file_size Then
                    If Documents.Document_GetFileFromFTP(ftp_url, ftp_folder, ftp_user, ftp_pass, file_name, local_folder, Documents.FTPOption.FTP_DEFAULT, result_text) Then
                        objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=1,log_updatedate=" & CLRUtility.Utilitys.FormatDateTime(Now) & " WHERE id=" & log_id, objCnn)
                        result_flag = True
                    Else
                        ' The error text is escaped with MySqlHelper before it goes into the
                        ' quoted log_error value. A Nothing error text is stored as an empty
                        ' string.
                        objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=99,log_updatedate=" & CLRUtility.Utilitys.FormatDateTime(Now) & ",log_error='" & MySqlHelper.EscapeString(If(result_text, "")) & "' WHERE id=" & log_id, objCnn)
                        result_flag = False

                    End If
                Else
                    objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=1,log_updatedate=" & CLRUtility.Utilitys.FormatDateTime(Now) & " WHERE id=" & log_id, objCnn)
                    result_flag = True
                End If
            Else
                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=99,log_updatedate=" & CLRUtility.Utilitys.FormatDateTime(Now) & ",log_error='" & MySqlHelper.EscapeString(If(result_text, "")) & "' WHERE id=" & log_id, objCnn)
                result_flag = False
            End If

        End If
        Return result_flag
    End Function

    ''' <summary>
    ''' Uses the server, user, password and folder supplied by the caller. ftp_folder is used as
    ''' given, with no "/" appended, and there is no size re-check: one transfer call decides status
    ''' 1 or 99.
    ''' </summary>
    Function sendDataToFTPServer(ByVal file_folder As String, ByVal file_name As String, ByVal ftp_server As String, ByVal ftp_user As String, ByVal ftp_pass As String, ByVal ftp_folder As String, ByRef result_text As String) As Boolean
        Dim result_flag As Boolean
        Dim ftp_url As String
        'var
        Dim local_folder As String
        Dim log_id As Integer
        log_id = Request.QueryString("log_id")
        result_flag = False
        ' The same guard as the other overload: if it fails, the method returns False and
        ' result_text stays as the caller passed it.
        If ftp_server <> "" And ftp_user <> "" And ftp_pass <> "" And ftp_folder <> "" And IsInsideAppData(file_folder, file_name) Then
            ftp_url = "ftp://" & ftp_server & "/"
            local_folder = Server.MapPath("~/App_Data//" & file_folder & "/")
            If Documents.Document_GetFileFromFTP(ftp_url, ftp_folder, ftp_user, ftp_pass, file_name, local_folder, Documents.FTPOption.FTP_DEFAULT, result_text) Then

                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=1,log_updatedate=" & CLRUtility.Utilitys.FormatDateTime(Now) & " WHERE id=" & log_id, objCnn)
                result_flag = True
            Else
                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=99,log_updatedate=" & CLRUtility.Utilitys.FormatDateTime(Now) & ",log_error='" & MySqlHelper.EscapeString(If(result_text, "")) & "' WHERE id=" & log_id, objCnn)
                result_flag = False
            End If

        End If
        Return result_flag
    End Function

    ''' <summary>
    ''' Guards the send and download paths against file names that leave App_Data. Leading slashes are trimmed so
    ''' Path.Combine cannot treat a part as rooted and drop the base. GetFullPath resolves "..", so
    ''' a folder of "..\x" resolves outside and fails. Null or empty parts count as empty, so
    ''' App_Data itself passes.
    ''' </summary>
    Friend Shared Function IsInsideAppData(ByVal file_folder As String, ByVal file_name As String) As Boolean
        ' HttpContext.Current must exist, so this shared method only works during a request.
        Dim base_path As String = IO.Path.GetFullPath(HttpContext.Current.Server.MapPath("~/App_Data/"))
        ' The trailing separator stops sibling folders from matching the prefix. For example,
        ' "C:\site\App_Data2\f" does not start with "C:\site\App_Data\".
        If Not base_path.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
            base_path &= IO.Path.DirectorySeparatorChar
        End If
        Dim folder_part As String = If(file_folder, "").TrimStart("/"c, "\"c)
        Dim name_part As String = If(file_name, "").TrimStart("/"c, "\"c)
        ' With three parts, Combine joins folder and name under the base before GetFullPath
        ' normalises the result.
        Dim full_path As String = IO.Path.GetFullPath(IO.Path.Combine(base_path, folder_part, name_part))
        ' The comparison ignores case, so differences in case alone do not move a path outside the
        ' base.
        Return full_path.StartsWith(base_path, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Rebuilds the list for the date chosen in the three dropdowns and the current status filter.
    ''' </summary>
    Protected Sub btn_search_Click(sender As Object, e As EventArgs) Handles btn_search.Click
        results.Text = getElectronicDataInterchange()
    End Sub
End Class
