Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports Xunit

' The program's state is shared, so its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A loopback FTP server (pyftpdlib) on SiteFolder and the SQL Server stand-in with the schema and
''' seed rows, both in a new folder, with the program's settings pointed at them.
''' </summary>
Public Class TestSite
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ftpchecker-" & Guid.NewGuid().ToString("N")) & "/"
    Public ReadOnly SiteFolder As String = Folder & "site/"
    Private ReadOnly Servers As New List(Of Process)
    Private ReadOnly SqlPort As Integer

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Directory.CreateDirectory(SiteFolder)
        Dim ftpPort As Integer = Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p {0} -u tester -P secret -w -d " & SiteFolder)
        SqlPort = Start("dotnet", Path.Combine(root, "stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll") & " {0} " & Folder & "db " &
                        Path.Combine(root, "src/Schema.sql") & " " & Path.Combine(root, "stubs/SqlServerStandIn/seed.sql"))
        Dim settings = Global.FTPChecker.My.MySettings.Default
        settings.FTPHost = "ftp://127.0.0.1:" & ftpPort
        settings.FTPUser = "tester"
        settings.FTPPwd = "secret"
        settings("conEDI") = ConnectionString("priteBexEDI")
        settings("conClaims") = ConnectionString("db_priteBex_Prod")
        Query("priteBexEDI", "DELETE FROM tblFTPDetails")
    End Sub

    Private Function ConnectionString(database As String) As String
        Return "Data Source=127.0.0.1," & SqlPort & ";Initial Catalog=" & database & ";User ID=tester;Password=secret"
    End Function

    Private Function Start(program As String, arguments As String) As Integer
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Servers.Add(Process.Start(New ProcessStartInfo(program, String.Format(arguments, port)) With {.UseShellExecute = False}))
        For i As Integer = 1 To 300
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return port
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException(program & " did not start")
    End Function

    ''' <summary>Runs SQL on the stand-in with @p0, @p1 … as parameters and returns its first result.</summary>
    Public Function Query(database As String, sql As String, ParamArray values() As String) As DataTable
        Using conn As New SqlConnection(ConnectionString(database)), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim result As New DataTable
            Call New SqlDataAdapter(cmd).Fill(result)
            Return result
        End Using
    End Function

    ''' <summary>The FTP logon row of a type, with its folders under this site's folder.</summary>
    Public Sub AddLogon(type As String, directory As String, removeFiles As String)
        Dim local As String = Folder & type & "/"
        IO.Directory.CreateDirectory(local & "Backup")
        IO.Directory.CreateDirectory(SiteFolder & directory)
        Query("priteBexEDI", "INSERT INTO tblFTPDetails VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
              type, "DATABASESERVER", Global.FTPChecker.My.MySettings.Default.FTPHost, "tester", "secret", directory, local, local, local & "Backup/", removeFiles)
    End Sub

    ''' <summary>A file on the site, last written the given number of minutes ago.</summary>
    Public Function SiteFile(name As String, minutesOld As Integer, Optional size As Integer = 10) As String
        Dim file As String = SiteFolder & name
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllBytes(file, New Byte(size - 1) {})
        IO.File.SetLastWriteTime(file, Date.Now.AddMinutes(-minutesOld))
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server In Servers
            server.Kill()
        Next
    End Sub
End Class
