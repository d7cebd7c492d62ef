Imports System.Data.SqlClient
Imports System.IO
Imports Ionic.Zip
Imports FTPChecker.Utilities.FTP

''' <summary>
''' Pulls files from FTP sites and logs the work; for the BHF feed it also loads downloaded zip
''' extracts into SQL Server and applies each record as an insert or update to the tblMHCP and
''' tblAddress tables. ReadFTPDir drives ReadFTPDirectory, which logs on, lists one remote directory
''' and hands the listing to DownloadFiles. ImportBHF chains UnzipFiles, UploadDBwithBHF and PostDB,
''' and PostDB calls GetBHFId and either AddNewHCP or an in-place update for each row. The shared
''' dsLogon DataSet holds the FTP details row that GetLogonDetails loads and that DownloadFiles,
''' ImportBHF and DoLogFileEntry read. GetLogonDetails must therefore run before any BHF, Member or
''' Ortho download or log entry. Member and Ortho downloads append local paths to the shared
''' xFiles2Import list, and nothing in this class clears that list.
''' </summary>
Public Class FTPCheckerMainClass

    ' Define Dataset used as global to all subs
    Public Shared dsLogon As New DataSet
    ''' <summary>
    ''' Gains one local path for each Member or Ortho file downloaded. Entries build up across calls
    ''' because no method here removes them.
    ''' </summary>
    Public Shared xFiles2Import As New ArrayList


    ''' <summary>
    ''' For the chosen feed, logs on, lists the remote directory and passes the listing to
    ''' DownloadFiles. An xType outside the four cases does nothing. Switch takes its host,
    ''' credentials and directory from application settings, and ReadFTPDir sets My.Settings.FTPDir
    ''' before each call. The other three read the first FTPDetails row.
    ''' </summary>
    Public Shared Sub ReadFTPDirectory(ByVal xType As String)
        'Used for CMS New

        Select Case xType

            Case "Switch"

                ' This branch has no Try, so a connection or listing failure propagates to
                ' ReadFTPDir and ends its directory loop.
                Dim xClient As New FTPClient(My.Settings.FTPHost, My.Settings.FTPUser, My.Settings.FTPPwd, True)
                xClient.UsePassive = True
                Dim xListing As FTPdirectory = xClient.ListDirectoryDetail(My.Settings.FTPDir, True)
                Dim xFiles = xListing.GetFiles("")
                DownloadFiles(xFiles, xType)


            Case "BHF"
                Try
                    Console.WriteLine(My.Settings.conClaims)
                    Console.WriteLine(My.Settings.conEDI)

                    ' Must run before the first DoLogFileEntry call, because the log folder comes
                    ' from the row this loads.
                    GetLogonDetails("BHF")

                    DoLogFileEntry("Logging on to FTP site", "BHF")

                    ' Only Rows(0) is used. With no matching row the indexing throws, and the log
                    ' call in the Catch reads the same row, so that second exception leaves the
                    ' method.
                    Dim xClient As New FTPClient(dsLogon.Tables("FTPDetails").Rows(0)("URL").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonName").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonPassword").ToString, True)
                    xClient.UsePassive = True
                    DoLogFileEntry("Logged on - Getting the directory", "BHF")
                    Dim xListing As FTPdirectory = xClient.ListDirectoryDetail(dsLogon.Tables("FTPDetails").Rows(0)("Directory").ToString, True)
                    Dim xFiles = xListing.GetFiles("")
                    DoLogFileEntry("Start downloading", "BHF")
                    DownloadFiles(xFiles, xType)
                Catch ex As Exception
                    DoLogFileEntry("Error in FTP download process " & vbCrLf & ex.Message, "BHF")
                End Try

            Case "Member"
                Try
                    Console.WriteLine(My.Settings.conClaims)
                    Console.WriteLine(My.Settings.conEDI)

                    ' Member looks up its FTP details under the Type key "Mem", while its log
                    ' entries still use "Member".
                    GetLogonDetails("Mem")

                    DoLogFileEntry("Logging on to FTP site", "Member")

                    ' Echoes the URL and user name to the console with the password masked.
                    Console.WriteLine("URL - " & dsLogon.Tables("FTPDetails").Rows(0)("URL").ToString & " Name - " & dsLogon.Tables("FTPDetails").Rows(0)("LogonName").ToString & " Pwd - " & "********")
                    Dim xClient As New FTPClient(dsLogon.Tables("FTPDetails").Rows(0)("URL").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonName").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonPassword").ToString, True)
                    xClient.UsePassive = True
                    DoLogFileEntry("Logged on - Getting the directory", "Member")
                    Dim xListing As FTPdirectory = xClient.ListDirectoryDetail(dsLogon.Tables("FTPDetails").Rows(0)("Directory").ToString, True)
                    Dim xFiles = xListing.GetFiles("")
                    DoLogFileEntry("Start downloading", "Member")
                    DownloadFiles(xFiles, xType)
                Catch ex As Exception
                    DoLogFileEntry("Error in FTP download process " & vbCrLf & ex.Message, "Member")
                End Try

            Case "Ortho"
                Try
                    Console.WriteLine(My.Settings.conClaims)
                    Console.WriteLine(My.Settings.conEDI)

                    ' Same sequence as BHF. It uses its own lookup key, and a missing row has the
                    ' same effect as described for BHF.
                    GetLogonDetails("Ortho")

                    DoLogFileEntry("Logging on to FTP site", "Ortho")

                    Dim xClient As New FTPClient(dsLogon.Tables("FTPDetails").Rows(0)("URL").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonName").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonPassword").ToString, True)
                    xClient.UsePassive = True
                    DoLogFileEntry("Logged on - Getting the directory", "Ortho")
                    Dim xListing As FTPdirectory = xClient.ListDirectoryDetail(dsLogon.Tables("FTPDetails").Rows(0)("Directory").ToString, True)
                    Dim xFiles = xListing.GetFiles("")
                    DoLogFileEntry("Start downloading", "Ortho")
                    DownloadFiles(xFiles, xType)
                Catch ex As Exception
                    DoLogFileEntry("Error in FTP download process " & vbCrLf & ex.Message, "Ortho")
                End Try

        End Select

    End Sub
    ''' <summary>
    ''' xFiles is late-bound. Each item must expose count, item(i), size, FileDateTime, Path and
    ''' FileName. Switch and BHF filter by size and age before downloading, and Member and Ortho
    ''' download every listed entry. Each case opens its own FTPClient rather than reusing the one
    ''' that produced the listing.
    ''' </summary>
    Public Shared Sub DownloadFiles(ByVal xFiles As Object, ByVal xType As String)

        Dim xFiletoImport As String
        Dim i As Integer
        Dim xfleCount As Integer = xFiles.count
        ' Files modified within the last 30 minutes are skipped by Switch and BHF. A file stamped
        ' 10 minutes ago waits for a later run, while one stamped 45 minutes ago qualifies.
        Dim xDate As Date = DateAdd(DateInterval.Minute, -30, Date.Now)
        Dim xAllFilesDownloaded As String = String.Empty

        Select Case xType
            Case "Switch"

                Dim xClient As New FTPClient(My.Settings.FTPHost, My.Settings.FTPUser, My.Settings.FTPPwd, False)
                For i = 0 To xfleCount - 1
                    Dim xImpFname As String
                    Dim xDSFile As String
                    Dim xSwitch As String

                    ' Both conditions are evaluated because VB And does not short-circuit. The
                    ' size must be under 2,000,000 in whatever unit the listing reports.
                    If xFiles.item(i).size < 2000000 And xFiles.Item(i).FileDateTime < xDate Then


                        xImpFname = xFiles.item(i).Path & "/" & xFiles.Item(i).FileName

                        xDSFile = My.Settings.FTPDownDir & xFiles.Item(i).FileName
                        xSwitch = xFiles.item(i).path
                        ' The two path checks are independent. If a path contains both markers,
                        ' the Switch folder wins because it is tested second. Otherwise the file
                        ' goes to FTPDownDir.
                        If xSwitch.Contains("RENMEZA") Then
                            xDSFile = My.Settings.FTPDownDir_RENMEZA & xFiles.Item(i).FileName
                        End If
                        If xSwitch.Contains("Switch") Then
                            xDSFile = My.Settings.FTPDownDir_Switch & xFiles.Item(i).FileName
                        End If
                        ' The remote delete follows the download with no Try. If Download throws,
                        ' the delete is skipped and the exception propagates to ReadFTPDir.
                        xClient.Download(xImpFname, xDSFile, False)
                        xClient.FtpDelete(xImpFname)
                        xFiletoImport = DateTime.Now.ToString & " - FTPMonitor has downloaded " & xDSFile & " from " & My.Settings.FTPDir


                        SaveTextToFile(xFiletoImport)

                    Else
                        ' Set as soon as any listed file fails the size or age test.
                        xAllFilesDownloaded = "Y"
                    End If

                Next i
                ' Logs the "nothing to download" line when the listing is empty or at least one
                ' file was skipped, whatever else was downloaded.
                If xfleCount = 0 Or xAllFilesDownloaded = "Y" Then
                    xFiletoImport = DateTime.Now.ToString & " - FTPMonitor checked " & My.Settings.FTPDir & " but found nothing to download"
                    SaveTextToFile(xFiletoImport)

                End If

            Case "BHF"
                Dim xDSFile As String
                Dim xDateConstraint As Date
                Dim xMaxDateTime As String = String.Empty
                Dim xLoop As Integer

                ' The first row of tblLogInfo for this type holds the date of the last successful
                ' BHF download. It bounds which files are fetched, and it is rewritten at the end
                ' when anything was downloaded.
                Dim xCommand As String = "Select * from tblLogInfo where txtType = 'BHF-DailyImport'"
                Dim xConn As New SqlConnection(My.Settings.conEDI)
                Dim xDA As New SqlDataAdapter(xCommand, xConn)
                ' "dddd" is a placeholder that is swapped for a parameter name only when an update
                ' is actually needed.
                Dim xCMd As New SqlCommand("Update tblLogInfo Set dteLastDate = dddd where txtType = 'BHF-DailyImport'", xConn)
                Dim xDS As New DataSet
                xDA.Fill(xDS, "LogInfo")

                ' The connection details come from dsLogon, so ReadFTPDirectory's GetLogonDetails
                ' call must have run first.
                Dim xClient As New FTPClient(dsLogon.Tables("FTPDetails").Rows(0)("URL").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonName").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonPassword").ToString, False)

                ' No Try surrounds this code. A missing row or a null date throws out to the Catch
                ' in ReadFTPDirectory's BHF branch, which logs it. The value is then pushed later
                ' by the DateAdd that follows.
                xDateConstraint = xDS.Tables(0).Rows(0)("dteLastDate")
                'Move datetime to end of last times day to make sure its really last time in so pick up the latest just in case import failed for latest file.

                xDateConstraint = DateAdd(DateInterval.Hour, 23.9, xDateConstraint)

                For i = 0 To xfleCount - 1
                    Try
                        ' Besides the size and age limits, only files strictly newer than the
                        ' shifted last-import time are fetched. Remote files are never deleted
                        ' here, so this date check alone stops repeat downloads.
                        If xFiles.item(i).size < 2000000 And xFiles.Item(i).FileDateTime < xDate And xFiles.Item(i).FileDateTime > xDateConstraint Then
                            xFiletoImport = xFiles.item(i).Path & "/" & xFiles.Item(i).FileName
                            xDSFile = dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString & xFiles.Item(i).FileName

                            DoLogFileEntry("Trying to download " & xFiletoImport, "BHF")
                            xClient.Download(xFiletoImport, xDSFile, False)
                            ' xLoop counts only files whose Download call returned without an
                            ' exception.
                            DoLogFileEntry("Downloaded " & xFiletoImport, "BHF")
                            ' when testing import is not being done with fetch - inserting file count to stop from registering no files
                            xLoop += 1

                            ' The latest file timestamp is kept as text, and CDate parses it back
                            ' under the current culture on each comparison.
                            If xMaxDateTime = String.Empty OrElse xFiles.Item(i).FileDateTime > CDate(xMaxDateTime) Then xMaxDateTime = xFiles.Item(i).FileDateTime.ToString

                        End If
                    Catch ex As Exception
                        ' Catching per file lets one failed download be logged without stopping
                        ' the rest of the listing.
                        DoLogFileEntry("Error when downloading files " & vbCrLf & "File to be downloaded = " & xFiletoImport & vbCrLf & vbCrLf & "Download to file = " & xDSFile & ex.Message, "BHF")
                    End Try

                Next i

                ' The stored date is left unchanged when nothing was fetched, so the next run uses
                ' the same window.
                If xLoop = 0 Then
                    DoLogFileEntry("No files downloaded - Last files downloaded on " & xDateConstraint, "BHF")
                Else
                    DoLogFileEntry(xLoop & " files downloaded", "BHF")
                    ' Assumes the timestamp text has a two-digit day at 0-1, a two-digit month at
                    ' 3-4 and a four-digit year at 6-9, and turns it into yyyy-MM-dd. The time of
                    ' day is dropped.
                    xMaxDateTime = xMaxDateTime.Substring(6, 4) & "-" & xMaxDateTime.Substring(3, 2) & "-" & xMaxDateTime.Substring(0, 2)
                    ' The placeholder becomes @LastDate, and the date text is bound as a
                    ' parameter.
                    xCMd.CommandText = xCMd.CommandText.Replace("dddd", "@LastDate")
                    xCMd.Parameters.AddWithValue("@LastDate", xMaxDateTime)
                    ' The connection is opened only for this update. Fill above opened and closed
                    ' it on its own.
                    xConn.Open()
                    xCMd.ExecuteNonQuery()
                    xConn.Close()
                End If

                xDS.Dispose()

            ' Unlike Switch and BHF, Member applies no size, age or date filter, so every listed
            ' entry is downloaded.
            Case "Member"
                Dim xDSFile As String
                ' A separate client is built from the same FTPDetails row that ReadFTPDirectory
                ' used.
                Dim xClient As New FTPClient(dsLogon.Tables("FTPDetails").Rows(0)("URL").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonName").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonPassword").ToString, False)

                For i = 0 To xfleCount - 1

                    xFiletoImport = xFiles.item(i).Path & "/" & xFiles.Item(i).FileName
                    xDSFile = dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString & xFiles.Item(i).FileName

                    xClient.Download(xFiletoImport, xDSFile, False)

                    'Delete file after download according to setting
                    If dsLogon.Tables("FTPDetails").Rows(0)("RemoveFiles") = True Then
                        ' Reached only after Download returned, so a failed download never removes
                        ' the remote copy. RemoveFiles is read from the FTPDetails row on every
                        ' iteration.
                        xClient.FtpDelete(xFiletoImport)
                    End If

                    xFiletoImport = DateTime.Now.ToString & " - FTPMonitor has downloaded " & xDSFile
                    DoLogFileEntry(xFiletoImport, "Member")

                    ' Records the local copy for whatever later code consumes xFiles2Import.
                    xFiles2Import.Add(xDSFile)

                Next i
                ' xAllFilesDownloaded is never set in this branch, so the message is logged only
                ' for an empty listing.
                If xfleCount = 0 Or xAllFilesDownloaded = "Y" Then
                    xFiletoImport = DateTime.Now.ToString & " - FTPMonitor checked but found nothing to download"
                    DoLogFileEntry(xFiletoImport, "Member")

                End If


            ' Mirrors the Member branch, differing only in the log type it writes to.
            Case "Ortho"
                Dim xDSFile As String
                Dim xClient As New FTPClient(dsLogon.Tables("FTPDetails").Rows(0)("URL").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonName").ToString, dsLogon.Tables("FTPDetails").Rows(0)("LogonPassword").ToString, False)

                For i = 0 To xfleCount - 1

                    xFiletoImport = xFiles.item(i).Path & "/" & xFiles.Item(i).FileName
                    xDSFile = dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString & xFiles.Item(i).FileName

                    xClient.Download(xFiletoImport, xDSFile, False)

                    'Delete file after download according to setting
                    If dsLogon.Tables("FTPDetails").Rows(0)("RemoveFiles") = True Then
                        xClient.FtpDelete(xFiletoImport)
                    End If

                    xFiletoImport = DateTime.Now.ToString & " - FTPMonitor has downloaded " & xDSFile
                    DoLogFileEntry(xFiletoImport, "Ortho")

                    ' Adds to the same shared list as Member, so entries from both feeds mix.
                    xFiles2Import.Add(xDSFile)

                Next i
                ' As in Member, only an empty listing produces this entry.
                If xfleCount = 0 Or xAllFilesDownloaded = "Y" Then
                    xFiletoImport = DateTime.Now.ToString & " - FTPMonitor checked but found nothing to download"
                    DoLogFileEntry(xFiletoImport, "Ortho")
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Appends one line to the Switch log file named in settings. Any exception is caught and not
    ''' rethrown. ErrInfo is passed ByVal, so the message assigned to it stays inside this method.
    ''' </summary>
    Public Shared Sub SaveTextToFile(ByVal strData As String, Optional ByVal ErrInfo As String = "")
        Dim objWriter As StreamWriter
        Try
            ' File.AppendText creates the log file if it does not exist yet.
            objWriter = File.AppendText(My.Settings.FTPLogFile)
            objWriter.WriteLine(strData)
            objWriter.Close()
        Catch Ex As Exception
            ErrInfo = Ex.Message

        End Try


    End Sub


    ''' <summary>
    ''' For Switch, runs one listing-and-download pass per line of the directory list file. The
    ''' other types run a single pass with directories taken from the database.
    ''' </summary>
    Public Shared Sub ReadFTPDir(ByVal xType As String)

        Dim i As Integer
        Dim xDirLines() As String

        Select Case xType
            Case "Switch"
                ' The whole directory list file is read on each Switch call.
                xDirLines = File.ReadAllLines(My.Settings.FTPDirFile)
                For i = 0 To xDirLines.Length - 1

                    ' Lines of three characters or fewer, such as blank lines, are ignored.
                    If Len(xDirLines(i)) > 3 Then
                        My.Settings.FTPDir = Trim(xDirLines(i))
                        If My.Settings.FTPDir.StartsWith("/") Then
                            ' Nothing leave as is
                        Else
                            ' Drops exactly one leading character when the trimmed line lacks a
                            ' leading slash, so "./in" becomes "/in".
                            My.Settings.FTPDir = My.Settings.FTPDir.Remove(0, 1)
                        End If
                        ' FTPDir is shared state here: it is changed in settings and then read
                        ' inside ReadFTPDirectory, so it must be set before this call.
                        ReadFTPDirectory(xType)

                    End If
                Next i
            Case "BHF"
                ReadFTPDirectory(xType)
            Case "Member"
                ReadFTPDirectory(xType)
            Case "Ortho"
                ReadFTPDirectory(xType)

        End Select

    End Sub
    ''' <summary>
    ''' Uploads a local file to FTPOutDir, keeping only its file name, and only when UpdateFTPSite
    ''' is on.
    ''' </summary>
    Public Shared Sub MoveFiletoFTP(ByVal xFileName As String)

        If My.Settings.UpdateFTPSite Then
            Dim xFTPClient As New FTPClient(My.Settings.FTPHost, My.Settings.FTPUser, My.Settings.FTPPwd, False)
            ' Splits on backslash and keeps the last piece, so "C:\out\a.txt" uploads as FTPOutDir
            ' & "a.txt".
            Dim xPathParts() = xFileName.Split("\")

            xFTPClient.Upload(xFileName, My.Settings.FTPOutDir & xPathParts(xPathParts.Length - 1))
        End If
    End Sub


    ''' <summary>
    ''' Processes every zip in SaveFolder in four steps: extract, stage into tmpBHF, post to the
    ''' provider tables, then move the zip to BackupFolder. An exception from the unzip, staging or
    ''' posting step leaves this method, and later zips wait for the next run.
    ''' </summary>
    Public Shared Sub ImportBHF()
        ' Loads the logon row only if no FTPDetails table exists yet, so a previously loaded row
        ' for another feed would be reused.
        If dsLogon.Tables("FTPDetails") Is Nothing Then
            GetLogonDetails("BHF")
        End If
        Dim xDirinfo As New DirectoryInfo(dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString)
        Dim xNoFiles As Integer
        ' The extension is compared in upper case, so ".zip" and ".ZIP" both count.
        For Each xFI As FileInfo In xDirinfo.GetFiles
            If xFI.Extension.ToUpper = ".ZIP" Then
                xNoFiles += 1
            End If
        Next

        ' The early exit still logs, which relies on the FTPDetails row loaded above.
        If xNoFiles = 0 Then
            DoLogFileEntry("No BHF import files were found " & DateTime.Now.ToString("u"), "BHF")
            Exit Sub
        End If

        ' The folder is listed a second time, so files added between the two listings are included
        ' here.
        For Each xFN As FileInfo In xDirinfo.GetFiles
            ' Each zip is extracted into the Extracted subfolder of SaveFolder, overwriting
            ' earlier extracts.
            If xFN.Extension.ToUpper = ".ZIP" Then
                ' Unzip Files
                UnzipFiles(xFN.Name, dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString & "Extracted\", dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString)

                DoLogFileEntry("Import of file " & xFN.Name & " started at " & DateTime.Now.ToString("u"), "BHF")

                ' Derives the extracted text file name from the zip name. A leading "TX" becomes
                ' "20" and "ZIP" becomes "txt", so "TX0412.ZIP" maps to Extracted\"200412.txt".
                ' Upper-casing first ensures the extension matches the replace.
                Dim xEFileName As String = xFN.Name.ToUpper
                If xEFileName.StartsWith("TX") Then
                    xEFileName = "20" & xEFileName.Substring(2, xEFileName.Length - 2)
                    xEFileName = dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString & "Extracted\" & xEFileName.Replace("ZIP", "txt")
                Else
                    xEFileName = dsLogon.Tables("FTPDetails").Rows(0)("SaveFolder").ToString & "Extracted\" & xFN.Name.ToUpper.Replace("ZIP", "txt")
                End If


                ' Load Tmp Pipe Downloaded data
                UploadDBwithBHF(xEFileName)
                ' UploadDBwithBHF has already refilled tmpBHF from the extracted file by this
                ' point.
                DoLogFileEntry("Import of file " & xFN.Name & " completed at " & DateTime.Now.ToString("u"), "BHF")
                ' The zip name travels into PostDB and ends up in the tLUPUser audit values.
                PostDB(xFN.Name)
                DoLogFileEntry("Database posted " & xFN.Name, "BHF")
                Try
                    ' FileInfo.MoveTo fails if the target exists, so any earlier backup with the
                    ' same name is removed first.
                    System.IO.File.Delete(dsLogon.Tables("FTPDetails").Rows(0)("BackupFolder").ToString & xFN.Name)
                    xFN.MoveTo(dsLogon.Tables("FTPDetails").Rows(0)("BackupFolder").ToString & xFN.Name)
                    ' Errors in this cleanup are swallowed. If the move fails, the zip stays in
                    ' SaveFolder and is imported again on the next run.
                    If System.IO.File.Exists(xEFileName) Then
                        System.IO.File.Delete(xEFileName)
                    End If

                Catch ex As Exception

                End Try

            End If
        Next

    End Sub
    ''' <summary>
    ''' Extracts every entry of xReadDir &amp; xFile into xStoreDir, overwriting existing files.
    ''' xReadDir must end with a path separator because the two are concatenated.
    ''' </summary>
    Public Shared Sub UnzipFiles(ByVal xFile As String, ByVal xStoreDir As String, ByVal xReadDir As String)

        Try
            Using File = ZipFile.Read(xReadDir & xFile)
                For Each e In File
                    ' This statement extracts each entry to the specified directory.

                    e.Extract(xStoreDir, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
        Catch ex As ZipException
            ' Only ZipException is caught, and it is shown in a message box, which needs an
            ' interactive session. Other exceptions propagate to ImportBHF.
            MsgBox(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Replaces the contents of tmpBHF with the pipe-delimited rows of one extracted file. The
    ''' first line decides the column count.
    ''' </summary>
    Public Shared Sub UploadDBwithBHF(ByVal xFile As String)

        ' Updated version of db upload for new CMS implementation which was rquested by the data acces people

        Dim xQuery As String = "Delete from tmpBHF"

        ' "priteBex_Prod" is not "priteBexEDI", so GetConnectionString returns a connection built
        ' from conClaims.
        Dim xConn As New SqlConnection(GetConnectionString("priteBex_Prod").ConnectionString)
        Dim xCmd As New SqlCommand(xQuery, xConn)
        ' Creates the bulkcopy instance
        Dim bulkCopy As SqlBulkCopy

        ' tmpBHF is emptied before the file is read, so an empty or missing file still leaves the
        ' table empty.
        xConn.Open()
        xCmd.ExecuteNonQuery()
        xConn.Close()

        Dim tLine As String = String.Empty
        Dim sFile As New StreamReader(xFile)


        ' Gets first row of header info so info can be passed as headers on table
        tLine = sFile.ReadLine
        ' Seems funny but makes the file sfafer that umo one is trying to update a ive file with no data info.

        If tLine Is Nothing Then
            sFile.Close()
            DoLogFileEntry("File " & xFile & " was found but is empty", "BHF")
            Exit Sub
        End If

        ' Header names are used only to count columns. The DataTable columns stay unnamed, so
        ' SqlBulkCopy maps them to tmpBHF by position.
        Dim xHeadArr() As String = tLine.Split("|")
        Dim xCol As String

        ' Creates a Data Table to hold the txt file data

        Dim MyTable As New DataTable
        For Each xCol In xHeadArr
            MyTable.Columns.Add(New DataColumn())
        Next
        tLine = sFile.ReadLine

        ' As long as there is data in the line read from the txt file keep on populating the DataTable
        Do Until tLine Is Nothing
            Dim row As DataRow = MyTable.NewRow()
            ' Assigning ItemArray throws when a line has more fields than the header. A line with
            ' fewer fields leaves the trailing columns null.
            row.ItemArray = tLine.Split("|")
            ' Lines whose first field is empty are skipped, including blank lines.
            If Not String.IsNullOrEmpty(row(0).ToString) Then
                ' seems small but this gets rid of iffy empty lines at start of file.
                MyTable.Rows.Add(row)
            End If


            tLine = sFile.ReadLine

        Loop
        sFile.Close()


        ' Creates the bulkcor\py instance using default options all at once
        bulkCopy = New SqlBulkCopy(xConn, SqlBulkCopyOptions.Default, Nothing)
        bulkCopy.DestinationTableName = "tmpBHF"
        ' A batch size equal to the row count sends everything in one batch. An empty table sets
        ' it to 0, which SqlBulkCopy also treats as a single batch.
        bulkCopy.BatchSize = MyTable.Rows.Count

        ' Copies the rows ( Makes copy real fast)
        xConn.Open()
        ' The connection is opened just for the copy and closed right after.
        bulkCopy.WriteToServer(MyTable)
        xConn.Close()

        ' Clean Up
        bulkCopy.Close()

    End Sub
    ''' <summary>
    ''' Reads every lstBHF row and decides per row whether to insert through AddNewHCP or update
    ''' tblMHCP and tblAddress in place. The update changes only the columns flagged in the row's
    ''' change code, using tblMapping to find the target table and column.
    ''' </summary>
    Public Shared Sub PostDB(ByVal xFileName As String)

        Dim xBHFInfoSet As New DataSet
        Dim xLoop As Integer
        Dim xQuery As String = "Select * from lstBHF"
        Dim xType As String
        Dim xBHFIID As Integer
        Dim xChangeCode As String
        Dim xConn As New SqlConnection(GetConnectionString("priteBex_Prod").ConnectionString)
        Dim xDA As New SqlDataAdapter(xQuery, xConn)
        ' lstBHF and tblMapping are loaded fully into memory before the connection is opened for
        ' the per-row commands.
        xDA.Fill(xBHFInfoSet, "BHF")
        xQuery = "Select * from tblMapping"
        Dim xDA2 As New SqlDataAdapter(xQuery, xConn)
        xDA2.Fill(xBHFInfoSet, "Mapping")
        xConn.Open()
        Dim xBHFI As Integer = xBHFInfoSet.Tables("BHF").Rows.Count
        Dim xFndBHF As Boolean = False


        Dim xUpdate As Integer
        Dim xInsert As Integer
        Dim xSQL As String
        Dim xAdrSQL As String

        Dim xdrs() As DataRow
        Dim xColIdx As Integer
        Dim xDtString As String
        Dim xDtStr As String
        Dim xChangedValues As Dictionary(Of Integer, String)


        For xLoop = 0 To xBHFI - 1

            xSQL = "Set "
            xAdrSQL = "Set "
            ' The change code is read as a string of '0'/'1' flags, one per column of the lstBHF
            ' row.
            xChangeCode = xBHFInfoSet.Tables("BHF").Rows(xLoop)("Change_Code(Revised)")

            xBHFIID = xBHFInfoSet.Tables("BHF").Rows(xLoop)("DB_ID")
            ' The three fields are concatenated into one code. An Active_Flag of "A", a
            ' Last_Action of "U" and a blank Prev_Status give "AU ".
            xType = xBHFInfoSet.Tables("BHF").Rows(xLoop)("Active_Flag") & xBHFInfoSet.Tables("BHF").Rows(xLoop)("Last_Action") & xBHFInfoSet.Tables("BHF").Rows(xLoop)("Prev_Status")

            ' Runs one existence query per row against tblMHCP by intBHFID, through GetBHFId's own
            ' connection.
            GetBHFId(xBHFIID, xFndBHF)

            ' "AA " always inserts and "DDA" always updates. "AU " and "AUD" depend on whether the
            ' id exists. Any other code matches neither Case and the row is skipped.
            If xType = "AA " Then xType = "Insert"
            If xType = "AU " And xFndBHF = False Then xType = "Insert"
            If xType = "AU " And xFndBHF = True Then xType = "Update"
            If xType = "AUD" And xFndBHF = False Then xType = "Insert"
            If xType = "AUD" And xFndBHF = True Then xType = "Update"
            If xType = "DDA" Then xType = "Update"

            Select Case xType
                Case "Insert"

                    ' New BHF record to add
                    AddNewHCP(xBHFInfoSet.Tables("BHF").Rows(xLoop), xFileName)
                    ' AddNewHCP handles its own errors, so this counts attempts, failed ones
                    ' included.
                    xInsert += 1

                Case "Update"
                    ' Incremented before the update runs, so failed updates are counted too.
                    xUpdate += 1
                    xChangedValues = New Dictionary(Of Integer, String)
                    Dim xSetParams As New List(Of SqlParameter)
                    Dim xAdrParams As New List(Of SqlParameter)
                    ' A '1' at position i selects column i of the row and is keyed as i + 1. Code
                    ' "0101" selects columns 1 and 3 under keys 2 and 4.
                    For xColIdx = 0 To xChangeCode.Length - 1
                        If xChangeCode.Substring(xColIdx, 1) = "1" Then

                            xChangedValues.Add(xColIdx + 1, xBHFInfoSet.Tables("BHF").Rows(xLoop)(xColIdx))

                        End If
                    Next xColIdx
                    Dim rowValue As KeyValuePair(Of Integer, String)
                    ' add content value insert
                    If xChangedValues IsNot Nothing Then
                        For Each rowValue In xChangedValues

                            ' Check Columbn for data mapping
                            xDtString = "intBHFSeqNO = '" & rowValue.Key & "'"
                            ' Looks up the mapping row whose intBHFSeqNO equals the key, and only
                            ' the first match is used. Keys without a mapping are ignored.
                            xdrs = xBHFInfoSet.Tables("Mapping").Select(xDtString, "", DataViewRowState.OriginalRows)
                            If xdrs.Length > 0 Then
                                ' Found match see what data table to update
                                ' 0= iCDTMS 1= iBHFEDI 2 = iDB column 3 = iBHFEDI column 4 = LOOKUP Table 5 = Data Type
                                Select Case xdrs(0)(1).ToString
                                    ' The target column's name prefix picks the format. A name
                                    ' starting with "d", such as "dRegStartDate", is treated as a
                                    ' date, one starting with "bln" as a flag, and anything else
                                    ' as text.
                                    Case "tblMHCP"
                                        'Calculate formating of column
                                        xDtStr = "String"
                                        Select Case xdrs(0)(2).ToString.StartsWith("d")
                                            Case True
                                                xDtStr = "Date"
                                        End Select
                                        Select Case xdrs(0)(2).ToString.StartsWith("bln")
                                            Case True
                                                xDtStr = "bln"
                                        End Select

                                        Select Case xDtStr
                                            Case "String"
                                                ' Parameter names come from the current list size
                                                ' (@s0, @s1, ...), so they stay unique within one
                                                ' row's statement.
                                                Dim xParamName As String = "@s" & xSetParams.Count
                                                xSQL = xSQL & xdrs(0)(2).ToString & " = " & xParamName & ", "
                                                xSetParams.Add(New SqlParameter(xParamName, rowValue.Value))

                                            Case "bln"
                                                Dim xval As Integer
                                                ' Exactly "0" writes 0 and every other value,
                                                ' including an empty one, writes 1. The digit goes
                                                ' into the SQL text rather than a parameter.
                                                If rowValue.Value = "0" Then
                                                    xval = 0
                                                Else
                                                    xval = 1
                                                End If
                                                xSQL = xSQL & xdrs(0)(2).ToString & " = " & xval & ", "

                                            Case "Date"

                                                If Len(rowValue.Value) > 0 Then
                                                    ' Expects yyyyMMdd and rewrites it as yyyy-MM-dd. A
                                                    ' value of one to seven characters makes Substring
                                                    ' throw here, outside the Try below. Text that is
                                                    ' not a valid date is left out of the update.
                                                    Dim xDt As String = rowValue.Value.Substring(0, 4) & "-" & rowValue.Value.Substring(4, 2) & "-" & rowValue.Value.Substring(6, 2)
                                                    If IsDate(xDt) Then
                                                        Dim xParamName As String = "@s" & xSetParams.Count
                                                        xSQL = xSQL & xdrs(0)(2).ToString & " = " & xParamName & ", "
                                                        xSetParams.Add(New SqlParameter(xParamName, xDt))
                                                    End If
                                                End If
                                        End Select

                                    Case "tblAddress"
                                        ' Address columns always go through @a parameters as plain
                                        ' text, with no date or flag handling.
                                        Dim xAdrParamName As String = "@a" & xAdrParams.Count
                                        xAdrSQL = xAdrSQL & xdrs(0)(2).ToString & " = " & xAdrParamName & ", "
                                        xAdrParams.Add(New SqlParameter(xAdrParamName, rowValue.Value))

                                End Select

                            End If
                        Next
                    End If
                    Try
                        ' Update tblMHCP record
                        xSQL = xSQL & "tLUPUser = @LUPUser, tLUPDate = '" & DateTime.Now.ToString("u").Substring(0, 10) & "'"
                        xSQL = xSQL & " Where intBHFID = " & xBHFIID
                        ' The UPDATE and a SELECT run as one batch. ExecuteScalar returns the
                        ' provider's FK_AddressID from that SELECT, which then targets the address
                        ' update.
                        xSQL = "Update tblMHCP " & xSQL & "Select FK_AddressID from tblMHCP where intBHFid = " & xBHFIID
                        Dim xCm2 As New SqlCommand(xSQL, xConn)
                        ' The row's set parameters are attached together, so their names must
                        ' match the @s placeholders built above.
                        xCm2.Parameters.AddRange(xSetParams.ToArray())
                        xCm2.Parameters.AddWithValue("@LUPUser", "BHF_" & xFileName)
                        Dim xQid As Integer
                        xQid = xCm2.ExecuteScalar

                        ' Update Address Record

                        If Len(xAdrSQL) > 4 Then
                            ' A length above four means at least one clause was added after "Set
                            ' ". Each clause ends in ", ", so tType closes the list, as in "Set
                            ' tPhAd1 = @a0,  tType = 'HCP' where id = 17".
                            xAdrSQL = "Update tblAddress " & xAdrSQL & " tType = 'HCP' where id = " & xQid
                            Dim xCmd As New SqlCommand(xAdrSQL, xConn)
                            xCmd.Parameters.AddRange(xAdrParams.ToArray())
                            xCmd.ExecuteNonQuery()
                        End If

                    Catch ex As Exception
                        ' A failed update is logged and the loop moves on to the next lstBHF row.
                        DoLogFileEntry("Record update general Exccception File " & xFileName & vbCrLf & ex.Message, "BHF")
                    End Try

            End Select

        Next xLoop

        xConn.Close()

        xBHFInfoSet.Dispose()

        ' Writes the counters from this file's rows to the BHF log.
        DoLogFileEntry(xUpdate & " records updated and " & xInsert & " records added", "BHF")


    End Sub
    ''' <summary>
    ''' Creates a tblAddress row and then a tblMHCP row that points at it, both from one lstBHF row.
    ''' It uses explicit parameterised INSERT commands. The DataTables only shape the values, and
    ''' positions 1-49 and 1-20 must line up with the column lists in the INSERTs.
    ''' </summary>
    Public Shared Sub AddNewHCP(ByVal xDatarow As DataRow, ByVal xFileName As String)

        Dim xBHFInfoSet As New DataSet
        Dim xQid As Integer
        Dim xItemIdx As Integer


        Dim xQuery As String = "Select * from tblMHCP where id = -1"
        ' "db_priteBex_Prod" also falls through to the conClaims connection string.
        Dim xConn As New SqlConnection(GetConnectionString("db_priteBex_Prod").ConnectionString)
        Dim xDA As New SqlDataAdapter(xQuery, xConn)
        ' Fill supplies the table schemas, so NewRow gets the right columns. Any rows it returns
        ' are not read.
        xDA.Fill(xBHFInfoSet, "tblMHCP")


        xQuery = "select * from tblAddress where id = -1"
        Dim xDA2 As New SqlDataAdapter(xQuery, xConn)
        xDA2.Fill(xBHFInfoSet, "tblAddress")


        Try

            Dim xDR As DataRow = xBHFInfoSet.Tables("tblMHCP").NewRow()

            Dim xADR As DataRow = xBHFInfoSet.Tables("tblAddress").NewRow()

            xADR("tType") = "HCP"
            xADR("tPhAd1") = xDatarow("Phys_Addr1")
            xADR("tPhAd2") = xDatarow("Phys_Addr2")
            xADR("tPHAd3") = xDatarow("Phys_Addr3")
            xADR("tPHAd4") = xDatarow("Phys_Town")
            xADR("tPhyProvince") = xDatarow("Physical_Province_Code")
            xADR("tPhPosCode") = ""
            xADR("tPosAd1") = xDatarow("Post_Addr1")
            xADR("tPosAd2") = xDatarow("Post_Addr2")
            xADR("tPosAd3") = xDatarow("Post_Addr3")
            xADR("tPosAd4") = xDatarow("Post_Town")
            xADR("tPosCode") = xDatarow("Post_Code")
            xADR("tTelNo") = xDatarow("Tel_No")
            xADR("tFaxNo") = xDatarow("Fax_Number")
            xADR("tCelNo") = ""
            xADR("tEmail") = xDatarow("E_Mail_Adr")
            xADR("tEMGTelNo") = xDatarow("Emergency_Tel_No")
            xADR("tPosCountry") = xDatarow("Pos_CountryCode")
            xADR("tPosProvince") = xDatarow("Postal_Province_Code")
            xADR("tPhyCountry") = xDatarow("Phys_countryCode")
            xADR("tPhyProvince") = xDatarow("Physical_Province_Code")

            ' The row is added only to the in-memory table. Nothing is saved through the adapters.
            xBHFInfoSet.Tables("tblAddress").Rows.Add(xADR)
            ' Starting at index 1 skips column 0. Every remaining DBNull becomes an empty string
            ' before the values are sent.
            For xItemIdx = 1 To xADR.ItemArray.Length - 1
                If IsDBNull(xADR.Item(xItemIdx)) Then
                    xADR.Item(xItemIdx) = ""
                End If
            Next

            ' first store address record into database

            Dim xcmdText As String
            Dim xdate As String
            Dim xdateEffDate As String
            Dim xLastUpdate As String

            xConn.Open()
            xcmdText = "INSERT INTO [db_PriteBex_Prod].[dbo].[tblAddress] ([tType],[tPhAd1],[tPhAd2],[tPhAd3],[tPhAd4],[tPhPosCode],[tPosAd1],[tPosAd2]," &
                 "[tPosAd3],[tPosAd4],[tPosCode],[tTelNo], [tFaxNo],[tCelNo],[tEmail],[tEMGTelNo],[tPosCountry],[tPosProvince],[tPhyCountry],[tPhyProvince]) VALUES("

            ' Items 1-20 are passed by position, so tblAddress's column order must match the
            ' column list in the INSERT. The suffix selects the new identity value.
            Dim xcmd2 As SqlCommand = InsertValuesCommand(xcmdText, New Object() {
                 xADR.Item(1), xADR.Item(2), xADR.Item(3), xADR.Item(4), xADR.Item(5), xADR.Item(6), xADR.Item(7), xADR.Item(8), xADR.Item(9), xADR.Item(10), xADR.Item(11), xADR.Item(12),
                 xADR.Item(13), xADR.Item(14), xADR.Item(15), xADR.Item(16), xADR.Item(17), xADR.Item(18), xADR.Item(19), xADR.Item(20)}, ") Select @@identity from tblAddress", xConn)
            ' xQid is the new address id, which becomes the provider row's FK_AddressID.
            xQid = xcmd2.ExecuteScalar

            ' Now Store tblMHCP info
            xDR.Item("FK_AddressID") = xQid
            xDR.Item("nGrpPracNo") = xDatarow("Practice_No")
            ' tCountry is assigned twice. The later Reg_Country_code value is the one stored.
            xDR.Item("tCountry") = xDatarow("Partner_No")
            xDR.Item("nPartnerNo") = xDatarow("Partner_No")
            xDR.Item("nPracNo") = xDatarow("Personal_PracticeNo")
            xDR.Item("tStatus") = xDatarow("Active_Flag")
            xDR.Item("nSAMDONo") = xDatarow("Council_No")
            ' A non-numeric discipline makes CInt throw into the outer Catch. The address row was
            ' already inserted by then, but no provider row is.
            xDR.Item("fk_Values_Dicipline") = CInt(xDatarow("Provider_Dicipline"))
            xDR.Item("tTitle") = xDatarow("Title")
            xDR.Item("tInitials") = xDatarow("Initials")
            xDR.Item("tPracticeName") = xDatarow("Practice_Name")
            xDR.Item("tSurname") = xDatarow("Surname")
            xDR.Item("tLanguage") = ""
            xDR.Item("tID") = xDatarow("ID_No")
            xDR.Item("tIDType") = xDatarow("Number_Type")
            xDR.Item("tCountry") = xDatarow("Reg_Country_code")
            xDR.Item("tProvince") = xDatarow("Physical_Province_Code")
            xDR.Item("tPlanCode") = ""
            xDR.Item("tPayMethod") = xDatarow("Pay_Method")
            xDR.Item("tBank") = xDatarow("Bank_Code")
            xDR.Item("tBnkBranch") = xDatarow("Bank_Branch")
            xDR.Item("tBnkBranchCode") = xDatarow("Bank_Branch_code")
            xDR.Item("tBnkAccNo") = xDatarow("Bank_Account_No")
            xDR.Item("tBnkAccType") = xDatarow("Account_Type")
            'Date formatting
            Dim xRegDate As String = xDatarow("Registration_Date")
            ' Expects yyyyMMdd, so "20150301" becomes "2015-03-01". Shorter text throws into the
            ' outer Catch.
            xRegDate = xRegDate.Substring(0, 4) & "-" & xRegDate.Substring(4, 2) & "-" & xRegDate.Substring(6, 2)
            xDR.Item("dRegStartDate") = xRegDate
            xDR.Item("tLUPUser") = "BHFAdd_" & xFileName
            xDR.Item("tLUPDate") = DateTime.Now.ToString("u").Substring(0, 10)
            xDR.Item("tVATNo") = xDatarow.Item("VAT_No")

            xDR.Item("tGrpPracDicipline") = CInt(xDatarow.Item("Practice_Dicipline")) 'Duplicated should be int
            xDR.Item("tGrpPracSubDicipline") = CInt(xDatarow.Item("Practice_Sub_Dicipline")) 'Duplicated should be int
            xDR.Item("tPracSubDicipline") = CInt(xDatarow.Item("Provider_Sub_Dicipline")) 'Duplicated should be int
            xDR.Item("tPracType") = xDatarow.Item("Practice_Type")
            xDR.Item("nNumPartners") = xDatarow.Item("Num_Partners")
            xDR.Item("tFirstName") = xDatarow.Item("First_Name")

            ' Numeric comparison: only a value equal to 0 gives False.
            If xDatarow.Item("Inc_Co") = 0 Then
                xDR.Item("blnIsCo") = False
            Else
                xDR.Item("blnIsCo") = True
            End If

            xDR.Item("tTradingName") = xDatarow.Item("Trading Name")
            xDR.Item("tCoREgNo") = xDatarow.Item("Co_REg_No")
            xDR.Item("blnDispensing") = CInt(xDatarow.Item("Dispensing"))

            ' Dates Date
            xdate = xDatarow.Item("Dispensing Date")
            Dim xDispense As String = String.Empty
            ' An empty dispensing date leaves dteDispensing null in the DataRow and sends an empty
            ' string in the INSERT.
            If Len(xDatarow.Item("Dispensing Date").ToString) > 0 Then
                xDispense = xdate.Substring(0, 4) & "-" & xdate.Substring(4, 2) & "-" & xdate.Substring(6, 2)
                xDR.Item("dteDispensing") = xDispense
            End If

            ' Dates reg eff
            xdate = xDatarow.Item("Date_Effective")
            ' Date_Effective and Last_Update have no empty-value guard, so both must hold at least
            ' eight characters.
            xdateEffDate = xdate.Substring(0, 4) & "-" & xdate.Substring(4, 2) & "-" & xdate.Substring(6, 2)
            xDR.Item("dteREgEffDate") = xdateEffDate

            'dates last updated
            xdate = xDatarow.Item("Last_Update")
            xLastUpdate = xdate.Substring(0, 4) & "-" & xdate.Substring(4, 2) & "-" & xdate.Substring(6, 2)
            xDR.Item("dteLastUpdate") = xLastUpdate
            xDR.Item("txtLastAction") = xDatarow.Item("Last_Action")
            xDR.Item("txtEDIVAN") = xDatarow.Item("EDI_VAN")
            xDR.Item("blnEDI") = CInt(xDatarow.Item("EDI_User"))
            xDR.Item("intBHFID") = xDatarow.Item("DB_Id")
            xDR.Item("tPrevStatus") = xDatarow.Item("Prev_Status")
            xBHFInfoSet.Tables("tblMHCP").Rows.Add(xDR)

            ' 49 columns match 49 values. Positions 23, 29 and 42-44 are replaced by the
            ' reformatted dates and today's date, while the rest come from the DataRow in column
            ' order.
            xcmdText = "INSERT INTO [db_PriteBex_Prod].[dbo].[tblMHCP] ([nGrpPracNo],[nPracNo],[nPartnerNo],[nSAMDONo],[fk_Values_Dicipline],[tTitle],[tInitials],[tPracticeName],[tSurname],[tLanguage], " &
                "[tID],[tIDType],[tCountry],[tProvince],[tPlanCode],[tPayMethod], [tBank],[tBnkAccName],[tBnkBranch],[tBnkBranchCode], [tBnkAccNo] ,[tBnkAccType] ,[dRegStartDate],dRegEndDate,dSusStartDate, dSusEndDate, " &
                "[tStatus],[tLUPUser], [tLUPDate],[FK_AddressID],[tVATNo],[tGrpPracDicipline], [tGrpPracSubDicipline], [tPracSubDicipline],[tPracType],[nNumPartners],[tFirstName],[blnIsCo],[tTradingName],[tCoRegNo]," &
             "[blnDispensing],[dteDispensing],[dteRegEffDate],[dteLastUpdate],[txtLastAction],[blnEDI],[txtEDIVAN],[intBHFID],[tPrevStatus])" &
             "VALUES("
            Try
                Dim xCmd3 As SqlCommand = InsertValuesCommand(xcmdText, New Object() {
                    xDR.Item(1), xDR.Item(2), xDR.Item(3), xDR.Item(4), xDR.Item(5), xDR.Item(6), xDR.Item(7), xDR.Item(8), xDR.Item(9), SqlText(xDR.Item(10)) & " ",
                    xDR.Item(11), xDR.Item(12), xDR.Item(13), xDR.Item(14), xDR.Item(15), xDR.Item(16), xDR.Item(17), xDR.Item(18), xDR.Item(19), xDR.Item(20),
                    xDR.Item(21), xDR.Item(22), xRegDate, xDR.Item(24), xDR.Item(25), xDR.Item(26), xDR.Item(27), xDR.Item(28), DateTime.Now.ToString("u").Substring(0, 10), SqlText(xDR.Item(30)) & " ", xDR.Item(31), xDR.Item(32), xDR.Item(33), xDR.Item(34), xDR.Item(35), xDR.Item(36), xDR.Item(37), xDR.Item(38),
                    xDR.Item(39), xDR.Item(40), xDR.Item(41), xDispense, xdateEffDate, xLastUpdate, xDR.Item(45), xDR.Item(46), xDR.Item(47), xDR.Item(48), xDR.Item(49)}, ")", xConn)
                ' Only SqlException is handled here. Other failures reach the outer Catch.
                xCmd3.ExecuteNonQuery()


            Catch ex As SqlClient.SqlException
                DoLogFileEntry("Sql Exccception File " & xFileName & vbCrLf & ex.Message, "BHF")
            End Try

        Catch ex As Exception
            ' The message box needs an interactive session. xItemIdx still holds the counter left
            ' over from the address null-cleanup loop.
            MsgBox("oops Could not store Record " & xItemIdx & vbCrLf & ex.Message)
            DoLogFileEntry("General Exccception File " & xFileName & vbCrLf & ex.Message, "BHF")
        End Try
        ' Runs after both Catch blocks, so the connection opened for the inserts is closed on
        ' failure too.
        xConn.Close()

    End Sub

    ''' <summary>
    ''' Maps Nothing and DBNull to an empty string and converts everything else with CStr.
    ''' </summary>
    Private Shared Function SqlText(ByVal xValue As Object) As String
        If xValue Is Nothing OrElse IsDBNull(xValue) Then Return String.Empty
        Return CStr(xValue)
    End Function

    Private Shared Function InsertValuesCommand(ByVal xPrefix As String, ByVal xValues() As Object, ByVal xSuffix As String, ByVal xConn As SqlConnection) As SqlCommand
        Dim xNames(xValues.Length - 1) As String
        Dim xCmd As New SqlCommand()
        For xIdx As Integer = 0 To xValues.Length - 1
            xNames(xIdx) = "@v" & xIdx
            xCmd.Parameters.AddWithValue(xNames(xIdx), SqlText(xValues(xIdx)))
        Next
        xCmd.CommandText = xPrefix & String.Join(", ", xNames) & xSuffix
        xCmd.Connection = xConn
        Return xCmd
    End Function

    ''' <summary>
    ''' Appends one line to a per-day log such as "BHFImportLog" followed by yyyyMMdd and ".txt" in
    ''' the LogFolder from FTPDetails. Any other xType writes nothing. Both branches of each Exists
    ''' check do the same thing, because AppendAllText creates a missing file.
    ''' </summary>
    Public Shared Sub DoLogFileEntry(ByVal xString As String, ByVal xType As String)
        Select Case xType
            Case "BHF"
                Dim xDate As String = DateTime.Today.ToString("yyyyMMdd")
                Dim xFile As String = "BHFImportLog" & xDate & ".txt"
                ' Reading Rows(0) requires GetLogonDetails to have loaded a row. Without one, this
                ' line throws before the Try.
                xFile = dsLogon.Tables("FTPDetails").Rows(0)("LogFolder").ToString & xFile
                Try
                    If System.IO.File.Exists(xFile) = True Then
                        System.IO.File.AppendAllText(xFile, xString & vbCrLf)

                    Else
                        System.IO.File.AppendAllText(xFile, xString & vbCrLf)

                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case "Member"
                Dim xDate As String = DateTime.Today.ToString("yyyyMMdd")
                Dim xFile As String = "MemberImportLog" & xDate & ".txt"
                xFile = dsLogon.Tables("FTPDetails").Rows(0)("LogFolder").ToString & xFile
                Try
                    If System.IO.File.Exists(xFile) = True Then
                        System.IO.File.AppendAllText(xFile, xString & vbCrLf)

                    Else
                        System.IO.File.AppendAllText(xFile, xString & vbCrLf)

                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "Ortho"
                Dim xDate As String = DateTime.Today.ToString("yyyyMMdd")
                Dim xFile As String = "OrthoImportLog" & xDate & ".txt"
                xFile = dsLogon.Tables("FTPDetails").Rows(0)("LogFolder").ToString & xFile
                Try
                    If System.IO.File.Exists(xFile) = True Then
                        System.IO.File.AppendAllText(xFile, xString & vbCrLf)

                    Else
                        System.IO.File.AppendAllText(xFile, xString & vbCrLf)

                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

        End Select
    End Sub

    ''' <summary>
    ''' Loads the FTPDetails row for one feed type and one server label into dsLogon. On the machine
    ''' named in the check it uses a different server label and rewrites the connection string.
    ''' </summary>
    Public Shared Sub GetLogonDetails(ByVal xFTPType As String)
        Dim xCommand As String
        Dim xServerlogon As String = "DATABASESERVER"
        Dim xConnSet As New SqlConnection(My.Settings.conEDI)
        If My.Computer.Name = "TELDERIXSERVER" Then
            ' Running on test desktop so change db accordingly
            xConnSet.ConnectionString = Replace(xConnSet.ConnectionString, "DATABASESERVER\SQLEXPRESS", "TelderixServer", Compare:=CompareMethod.Text)

            xServerlogon = "TelderixServer"
        End If

        xCommand = "Select * from tblFTPDEtails where Type = @Type AND System = @System"

        Dim xDA As New SqlDataAdapter(xCommand, xConnSet)
        ' A Nothing argument is sent as an empty string rather than a null parameter.
        xDA.SelectCommand.Parameters.AddWithValue("@Type", If(xFTPType, String.Empty))
        xDA.SelectCommand.Parameters.AddWithValue("@System", xServerlogon)
        ' Clears every table in dsLogon, including BHFidExist, before the new fill.
        dsLogon.Tables.Clear()
        xDA.Fill(dsLogon, "FTPDetails")

    End Sub
    ''' <summary>
    ''' Sets xFound to whether any tblMHCP row carries the given intBHFID. It reads through
    ''' conClaims, with the same machine-name override as GetLogonDetails.
    ''' </summary>
    Public Shared Sub GetBHFId(ByVal xBHFId As Integer, ByRef xFound As Boolean)

        Dim xCommand As String
        Dim xConnSet As New SqlConnection(My.Settings.conClaims)
        If My.Computer.Name = "TELDERIXSERVER" Then
            ' Running on test desktop so change db accordingly
            xConnSet.ConnectionString = Replace(xConnSet.ConnectionString, "DATABASESERVER\SQLEXPRESS", "TelderixServer", Compare:=CompareMethod.Text)
        End If

        ' The id is an Integer, so only digits, or a minus sign for negatives, can reach this
        ' text.
        xCommand = "Select * from tblMHCP where intBHFID = " & xBHFId

        Dim xDA As New SqlDataAdapter(xCommand, xConnSet)
        ' Fill would append to the existing rows, so the table is cleared first. The count below
        ' then reflects only this id.
        If dsLogon.Tables("BHFidExist") IsNot Nothing Then
            dsLogon.Tables("BHFidExist").Clear()
        End If
        xDA.Fill(dsLogon, "BHFidExist")

        If dsLogon.Tables("BHFidExist").Rows.Count > 0 Then
            xFound = True
        Else
            xFound = False
        End If
    End Sub
    ''' <summary>
    ''' "priteBexEDI" selects conEDI and any other name selects conClaims, with the same
    ''' machine-name server rewrite as the other lookups. The connection is returned closed.
    ''' </summary>
    Public Shared Function GetConnectionString(ByVal xDB As String) As SqlConnection
        Dim xConnSet As New SqlConnection
        If xDB = "priteBexEDI" Then
            xConnSet.ConnectionString = My.Settings.conEDI
        Else
            xConnSet.ConnectionString = My.Settings.conClaims
        End If
        If My.Computer.Name = "TELDERIXSERVER" Then
            ' Running on test desktop so change db accordingly
            xConnSet.ConnectionString = Replace(xConnSet.ConnectionString, "DATABASESERVER\SQLEXPRESS", "TelderixServer", Compare:=CompareMethod.Text)
        End If
        Return xConnSet
    End Function
End Class
