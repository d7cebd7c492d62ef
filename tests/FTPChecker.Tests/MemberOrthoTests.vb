Imports System.IO
Imports Xunit

Public Class MemberOrthoTests
    Implements IDisposable

    Private ReadOnly Site As New TestSite()

    <Fact>
    Public Sub MemberDownloadFetchesListsLogsAndRemovesFromSite()
        Site.AddLogon("Mem", "Members/", "1")
        Dim remote As String = Site.SiteFile("Members/members1.csv", 0)

        Global.FTPChecker.FTPCheckerMainClass.ReadFTPDir("Member")

        Dim local As String = Site.Folder & "Mem/members1.csv"
        Assert.True(File.Exists(local))
        Assert.False(File.Exists(remote))
        Assert.Contains(local, Global.FTPChecker.FTPCheckerMainClass.xFiles2Import.Cast(Of String)())
        Assert.Contains("FTPMonitor has downloaded " & local, File.ReadAllText(Site.Folder & "Mem/MemberImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt"))
    End Sub

    <Fact>
    Public Sub OrthoDownloadKeepsFilesOnSiteWhenRemoveFilesIsNotSet()
        Site.AddLogon("Ortho", "Ortho/", "0")
        Dim remote As String = Site.SiteFile("Ortho/ortho1.csv", 0)

        Global.FTPChecker.FTPCheckerMainClass.ReadFTPDir("Ortho")

        Dim local As String = Site.Folder & "Ortho/ortho1.csv"
        Assert.True(File.Exists(local))
        Assert.True(File.Exists(remote))
        Assert.Contains(local, Global.FTPChecker.FTPCheckerMainClass.xFiles2Import.Cast(Of String)())
        Assert.Contains("FTPMonitor has downloaded " & local, File.ReadAllText(Site.Folder & "Ortho/OrthoImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Dispose()
    End Sub
End Class
