Imports System.IO
Imports Xunit

Public Class SwitchCheckTests
    Implements IDisposable

    Private ReadOnly Site As New TestSite()

    <Fact>
    Public Sub SwitchCheckFetchesOldSmallFilesIntoTheirFolderAndLogs()
        Dim settings = Global.FTPChecker.My.MySettings.Default
        settings.FTPDirFile = Site.Folder & "FTPDir.txt"
        settings.FTPDownDir = Site.Folder & "Down/"
        settings.FTPDownDir_Switch = Site.Folder & "Switch/"
        settings.FTPDownDir_RENMEZA = Site.Folder & "RENMEZA/"
        settings.FTPLogFile = Site.Folder & "FTPLog.txt"
        For Each folder In {"Down", "Switch", "RENMEZA", "site/Empty"}
            Directory.CreateDirectory(Site.Folder & folder)
        Next
        File.WriteAllLines(settings.FTPDirFile, {"/SwitchData/", "/RENMEZA/In/", "/Other/", "/Empty/", "ab"})
        Dim switchFile As String = Site.SiteFile("SwitchData/old.edi", 120)
        Dim youngFile As String = Site.SiteFile("SwitchData/young.edi", 0)
        Dim bigFile As String = Site.SiteFile("SwitchData/big.edi", 120, 2000000)
        Site.SiteFile("RENMEZA/In/claim.txt", 120)
        Site.SiteFile("Other/other.txt", 120)

        Global.FTPChecker.StartFTPChecker.Main()

        Assert.True(File.Exists(Site.Folder & "Switch/old.edi"))
        Assert.False(File.Exists(switchFile))
        Assert.True(File.Exists(Site.Folder & "RENMEZA/claim.txt"))
        Assert.True(File.Exists(Site.Folder & "Down/other.txt"))
        Assert.True(File.Exists(youngFile))
        Assert.True(File.Exists(bigFile))
        Assert.False(File.Exists(Site.Folder & "Switch/big.edi"))
        Dim log As String = File.ReadAllText(settings.FTPLogFile)
        Assert.Contains(" - FTPMonitor has downloaded " & Site.Folder & "Switch/old.edi from /SwitchData/", log)
        Assert.Contains("FTPMonitor checked /SwitchData/ but found nothing to download", log)
        Assert.Contains("FTPMonitor checked /Empty/ but found nothing to download", log)
        Assert.DoesNotContain("checked /Other/", log)
    End Sub

    <Fact>
    Public Sub UploadSendsTheFileToTheOutFolderOnlyWhenUpdateFTPSiteIsSet()
        Dim settings = Global.FTPChecker.My.MySettings.Default
        settings.FTPOutDir = "/Out/"
        Directory.CreateDirectory(Site.SiteFolder & "Out")
        File.WriteAllText(Site.Folder & "claims.txt", "claims")
        File.WriteAllText(Site.Folder & "kept.txt", "kept")

        settings.UpdateFTPSite = "True"
        Global.FTPChecker.FTPCheckerMainClass.MoveFiletoFTP(Site.Folder & "\claims.txt")
        settings.UpdateFTPSite = "False"
        Global.FTPChecker.FTPCheckerMainClass.MoveFiletoFTP(Site.Folder & "\kept.txt")

        Assert.Equal("claims", File.ReadAllText(Site.SiteFolder & "Out/claims.txt"))
        Assert.False(File.Exists(Site.SiteFolder & "Out/kept.txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Dispose()
    End Sub
End Class
