Imports System.Net

Namespace POSMySQL.POSControl

    ''' <summary>
    ''' Transfers of document files to a supplier's FTP server.
    ''' </summary>
    Public Class Documents

        Enum FTPOption
            FTP_DEFAULT
        End Enum

        ''' <summary>
        ''' Uploads local_folder + file_name, in binary, to ftp_url into ftp_folder under the same
        ''' name. On failure it returns False with the error's message in result_text.
        ''' </summary>
        Shared Function Document_GetFileFromFTP(ByVal ftp_url As String, ByVal ftp_folder As String, ByVal ftp_user As String, ByVal ftp_pass As String, ByVal file_name As String, ByVal local_folder As String, ByVal ftp_option As FTPOption, ByRef result_text As String) As Boolean
            Try
                Dim request As FtpWebRequest = CreateRequest(ftp_url, ftp_folder, ftp_user, ftp_pass, file_name, WebRequestMethods.Ftp.UploadFile)
                Dim content As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(local_folder, file_name))
                Using stream As IO.Stream = request.GetRequestStream()
                    stream.Write(content, 0, content.Length)
                End Using
                request.GetResponse().Close()
                Return True
            Catch ex As Exception
                result_text = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The size in bytes of the remote file, counted over a binary download (SIZE is refused
        ''' in ASCII mode by some servers), or -1 when it can't be read. result_text is ByVal: the
        ''' page passes its server URL there.
        ''' </summary>
        Shared Function Document_GetFileSizeFromFTP(ByVal ftp_url As String, ByVal ftp_folder As String, ByVal ftp_user As String, ByVal ftp_pass As String, ByVal file_name As String, ByVal result_text As String) As Long
            Try
                Dim request As FtpWebRequest = CreateRequest(ftp_url, ftp_folder, ftp_user, ftp_pass, file_name, WebRequestMethods.Ftp.DownloadFile)
                Using response As WebResponse = request.GetResponse(), stream As IO.Stream = response.GetResponseStream(), copy As New IO.MemoryStream()
                    stream.CopyTo(copy)
                    Return copy.Length
                End Using
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Private Shared Function CreateRequest(ByVal ftp_url As String, ByVal ftp_folder As String, ByVal ftp_user As String, ByVal ftp_pass As String, ByVal file_name As String, ByVal method As String) As FtpWebRequest
            Dim folder As String = ftp_folder.Trim("/"c)
            Dim request As FtpWebRequest = CType(WebRequest.Create(ftp_url.TrimEnd("/"c) & "/" & If(folder = "", "", folder & "/") & file_name), FtpWebRequest)
            request.Method = method
            request.Credentials = New NetworkCredential(ftp_user, ftp_pass)
            request.UseBinary = True
            request.KeepAlive = False
            Return request
        End Function

    End Class

End Namespace
