Partial Public Class Inventory_DownloadFile
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Answers with App_Data/file_folder/file_name as an attachment, or 404 when the file is
    ''' missing or the path leaves App_Data.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim file_name As String = Request.QueryString("file_name")
        Dim file_folder As String = Request.QueryString("file_folder")
        ' file_path stays empty when IsInsideAppData rejects the pair. File.Exists returns False
        ' for an empty path, so a path outside App_Data ends in the same 404 as a missing file.
        Dim file_path As String = ""
        If Inventory_EDI.IsInsideAppData(file_folder, file_name) Then
            file_path = Server.MapPath("~/App_Data/" & file_folder & "/" & file_name)
        End If
        If Not IO.File.Exists(file_path) Then
            Response.StatusCode = 404
            ' Response.End stops the request here, so nothing below it runs for a rejected or
            ' missing file.
            Response.End()
        End If
        Response.ContentType = "application/octet-stream"
        ' The attachment name comes from the resolved path, so it is the bare file_name without
        ' its folder.
        Response.AddHeader("Content-Disposition", "attachment; filename=" & IO.Path.GetFileName(file_path))
        Response.TransmitFile(file_path)
        Response.End()
    End Sub

End Class
