Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Namespace Utilities.FTP

    ''' <summary>
    ''' FTP client over System.Net.FtpWebRequest. Hostname is a URL such as ftp://host:port;
    ''' remote paths are taken from the root of the site.
    ''' </summary>
    Public Class FTPClient
        Private _hostname As String
        Private _credentials As NetworkCredential
        Private _keepAlive As Boolean

        Public Property UsePassive As Boolean = True

        Public Sub New(ByVal Hostname As String, ByVal Username As String, ByVal Password As String, ByVal KeepAlive As Boolean)
            _hostname = Hostname.TrimEnd("/"c)
            _credentials = New NetworkCredential(Username, Password)
            _keepAlive = KeepAlive
        End Sub

        ''' <summary>
        ''' Lists a folder of the site; with doDateTimeStamp each file's time is asked of the server.
        ''' </summary>
        Public Function ListDirectoryDetail(ByVal directory As String, ByVal doDateTimeStamp As Boolean) As FTPdirectory
            Dim ftp As FtpWebRequest = GetRequest(directory)
            ftp.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            Dim listing As String
            Using response As WebResponse = ftp.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                listing = reader.ReadToEnd()
            End Using
            Dim result As New FTPdirectory(listing, directory.TrimEnd("/"c))
            If doDateTimeStamp Then
                For Each xFile As FTPfileInfo In result.GetFiles("")
                    Dim xStamp As FtpWebRequest = GetRequest(xFile.Path & "/" & xFile.FileName)
                    xStamp.Method = WebRequestMethods.Ftp.GetDateTimestamp
                    Using response As FtpWebResponse = CType(xStamp.GetResponse(), FtpWebResponse)
                        xFile.FileDateTime = response.LastModified
                    End Using
                Next
            End If
            Return result
        End Function

        Public Function Download(ByVal sourceFilename As String, ByVal localFilename As String, ByVal PermitOverwrite As Boolean) As Boolean
            If File.Exists(localFilename) AndAlso Not PermitOverwrite Then
                Throw New ApplicationException("Target file " & localFilename & " already exists")
            End If
            Dim ftp As FtpWebRequest = GetRequest(sourceFilename)
            ftp.Method = WebRequestMethods.Ftp.DownloadFile
            Using response As WebResponse = ftp.GetResponse(), fs As New FileStream(localFilename, FileMode.Create)
                response.GetResponseStream().CopyTo(fs)
            End Using
            Return True
        End Function

        Public Function Upload(ByVal localFilename As String, ByVal targetFilename As String) As Boolean
            Dim ftp As FtpWebRequest = GetRequest(targetFilename)
            ftp.Method = WebRequestMethods.Ftp.UploadFile
            Using fs As New FileStream(localFilename, FileMode.Open, FileAccess.Read), rs As Stream = ftp.GetRequestStream()
                fs.CopyTo(rs)
            End Using
            ftp.GetResponse().Close()
            Return True
        End Function

        Public Function FtpDelete(ByVal filename As String) As Boolean
            Dim ftp As FtpWebRequest = GetRequest(filename)
            ftp.Method = WebRequestMethods.Ftp.DeleteFile
            ftp.GetResponse().Close()
            Return True
        End Function

        Private Function GetRequest(ByVal remotePath As String) As FtpWebRequest
            Dim ftp As FtpWebRequest = CType(WebRequest.Create(_hostname & "/" & remotePath.TrimStart("/"c)), FtpWebRequest)
            ftp.Credentials = _credentials
            ftp.UsePassive = UsePassive
            ftp.KeepAlive = _keepAlive
            ftp.UseBinary = True
            Return ftp
        End Function
    End Class

    ''' <summary>
    ''' The entries of one folder, read from a Unix-style LIST answer.
    ''' </summary>
    Public Class FTPdirectory
        Inherits List(Of FTPfileInfo)

        Private Shared ReadOnly ListLine As New Regex("^(?<type>[-dl])\S{9}\s+\d+\s+\S+\s+\S+\s+(?<size>\d+)\s+\w{3}\s+\d+\s+[\d:]+\s(?<name>.+)$")

        Public Sub New()
        End Sub

        Public Sub New(ByVal listing As String, ByVal path As String)
            For Each xLine As String In listing.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim m As Match = ListLine.Match(xLine)
                If m.Success Then
                    Add(New FTPfileInfo With {.FileName = m.Groups("name").Value, .Path = path, .Size = CLng(m.Groups("size").Value), .IsDirectory = m.Groups("type").Value = "d"})
                End If
            Next
        End Sub

        ''' <summary>
        ''' The files (no folders) whose name ends with the extension; "" gives them all.
        ''' </summary>
        Public Function GetFiles(ByVal ext As String) As FTPdirectory
            Dim result As New FTPdirectory
            For Each xFile As FTPfileInfo In Me
                If Not xFile.IsDirectory AndAlso xFile.FileName.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then result.Add(xFile)
            Next
            Return result
        End Function
    End Class

    Public Class FTPfileInfo
        Public Property FileName As String
        Public Property Path As String
        Public Property Size As Long
        Public Property FileDateTime As Date
        Public Property IsDirectory As Boolean
    End Class

End Namespace
