Imports System.IO
Imports Xunit

Public Class MemberOrthoTests
    Implements IDisposable

    Private ReadOnly Site As New TestSite()

    <Fact>
    Public Sub MemberDownloadFetchesListsLogsAndRemovesFromSite()
        DownloadsListsAndLogs("Member", "Mem", "1", True)
    End Sub

    <Fact>
    Public Sub OrthoDownloadKeepsFilesOnSiteWhenRemoveFilesIsNotSet()
        DownloadsListsAndLogs("Ortho", "Ortho", "0", False)
    End Sub

    ' The public call ReadFTPDir(job) with the logon row of logonType.
    Private Sub DownloadsListsAndLogs(job As String, logonType As String, removeFiles As String, removedFromSite As Boolean)
        Site.AddLogon(logonType, job & "/", removeFiles)
        Dim remote As String = Site.SiteFile(job & "/" & job & "1.csv", 0)

        Global.FTPChecker.FTPCheckerMainClass.ReadFTPDir(job)

        Dim local As String = Site.Folder & logonType & "/" & job & "1.csv"
        Assert.True(File.Exists(local))
        Assert.Equal(removedFromSite, Not File.Exists(remote))
        Assert.Contains(local, Global.FTPChecker.FTPCheckerMainClass.xFiles2Import.Cast(Of String)())
        Assert.Contains("FTPMonitor has downloaded " & local, File.ReadAllText(Site.Folder & logonType & "/" & job & "ImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Dispose()
    End Sub
End Class
