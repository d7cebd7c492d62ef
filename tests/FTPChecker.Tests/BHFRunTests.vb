Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

Public Class BHFRunTests
    Implements IDisposable

    Private ReadOnly Site As New TestSite()
    Private ReadOnly SaveFolder As String = Site.Folder & "BHF/"
    ' One practice line of the BHF file, its fields in the order of tmpBHF.
    Private Const Practice As String = "1001|123456|654321|1|7788|14|0|14|0|1|DR|AB|Anna|Botha|Botha Practice||8001015009087|1|ZA|20200101|20200201|" &
        "1 Main Rd|||Durban|KZN|ZA|PO Box 1|||Durban|4000|KZN|ZA|0311234567||anna@example.com||1|250655|Musgrave|250655|123456789|1|4123456789|" &
        "1|0||0||1|VAN|20261201|A|A||000000000000000000000000000000000000000000000000000000000"

    Public Sub New()
        Site.AddLogon("BHF", "BHF/", "0")
    End Sub

    ' A practice line with the fields at the given places (from 0) changed.
    Private Shared Function Line(ParamArray changes() As Object) As String
        Dim fields() As String = Practice.Split("|"c)
        For i As Integer = 0 To changes.Length - 1 Step 2
            fields(CInt(changes(i))) = CStr(changes(i + 1))
        Next
        Return String.Join("|", fields) & vbCrLf
    End Function

    Private Sub SiteZip(name As String, daysOld As Integer, text As String)
        Using zip As New Ionic.Zip.ZipFile()
            zip.AddEntry("20" & name.Substring(2, 6) & ".txt", text)
            zip.Save(Site.SiteFile("BHF/" & name, 0))
        End Using
        File.SetLastWriteTime(Site.SiteFolder & "BHF/" & name, Date.Now.AddDays(-daysOld))
    End Sub

    Private Sub SetLastDate(daysAgo As Integer)
        Site.Query("priteBexEDI", "UPDATE tblLogInfo SET dteLastDate = @p0 WHERE txtType = @p1", Date.Today.AddDays(-daysAgo).ToString("yyyy-MM-dd"), "BHF-DailyImport")
    End Sub

    ' The BHF run as the program starts it, in the culture it runs under (LANG=en_GB.UTF-8).
    Private Function RunBHF() As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Global.FTPChecker.StartBHFImport.Main()
        Return File.ReadAllText(SaveFolder & "BHFImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt")
    End Function

    <Fact>
    Public Sub BHFRunDownloadsNewZipAddsNewAndUpdatesKnownPractices()
        SetLastDate(5)
        Site.Query("db_priteBex_Prod", "INSERT INTO tblAddress (tType, tPhAd4) VALUES (@p0, @p1)", "HCP", "Durban")
        Site.Query("db_priteBex_Prod", "INSERT INTO tblMHCP (intBHFID, tSurname, FK_AddressID) VALUES (@p0, @p1, @p2)", "1001", "Botha", "1")
        SiteZip("TX261201.zip", 10, Line(0, "3003"))
        File.WriteAllText(SaveFolder & "Backup/TX261213.zip", "an earlier backup of the same name")
        ' AU of the known practice 1001: Surname (13), Phys_Town (24) and Dispensing (48) flagged as changed.
        Dim changed As String = New String("0"c, 57).Remove(13, 1).Insert(13, "1").Remove(24, 1).Insert(24, "1").Remove(48, 1).Insert(48, "1")
        ' The file starts with a header line of the field names.
        Dim header As String = String.Join("|", Site.Query("db_priteBex_Prod", "SELECT * FROM tmpBHF").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        SiteZip("TX261213.zip", 2, header & vbCrLf & Line(0, "2002", 13, "Nkosi") & Line(13, "Smith", 24, "Cape Town", 48, "1", 54, "U", 56, changed))

        Dim log As String = RunBHF()

        Assert.Contains("1 files downloaded", log)
        Assert.Contains("1 records updated and 1 records added", log)
        Assert.True(File.Exists(SaveFolder & "Backup/TX261213.zip"))
        Assert.False(File.Exists(SaveFolder & "TX261213.zip"))
        Assert.False(File.Exists(SaveFolder & "Backup/TX261201.zip"))
        Assert.False(File.Exists(SaveFolder & "Extracted/20261213.txt"))
        Assert.Equal(Date.Today.AddDays(-2), Site.Query("priteBexEDI", "SELECT dteLastDate FROM tblLogInfo").Rows(0)(0))
        Dim added As DataRow = Site.Query("db_priteBex_Prod", "SELECT * FROM tblMHCP WHERE intBHFID = @p0", "2002").Rows(0)
        Assert.Equal("Nkosi", added("tSurname"))
        Assert.Equal(123456, added("nGrpPracNo"))
        Assert.Equal(New Date(2020, 1, 1), added("dRegStartDate"))
        Assert.Equal("1 Main Rd", Site.Query("db_priteBex_Prod", "SELECT tPhAd1 FROM tblAddress WHERE id = @p0", CStr(added("FK_AddressID"))).Rows(0)(0))
        Dim known As DataRow = Site.Query("db_priteBex_Prod", "SELECT * FROM tblMHCP WHERE intBHFID = @p0", "1001").Rows(0)
        Assert.Equal("Smith", known("tSurname"))
        Assert.Equal(True, known("blnDispensing"))
        Assert.Equal("BHF_TX261213.zip", known("tLUPUser"))
        Assert.Equal("Cape Town", Site.Query("db_priteBex_Prod", "SELECT tPhAd4 FROM tblAddress WHERE id = @p0", "1").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BHFRunLogsWhenNothingIsNewerThanTheLastDateAndNoZipIsThere()
        SetLastDate(0)
        SiteZip("TX261210.zip", 1, Line())

        Dim log As String = RunBHF()

        Assert.Contains("No files downloaded - Last files downloaded on", log)
        Assert.Contains("No BHF import files were found", log)
        Assert.Empty(Site.Query("db_priteBex_Prod", "SELECT * FROM tblMHCP").Rows)
    End Sub

    <Fact>
    Public Sub BHFRunLogsAnEmptyFile()
        SetLastDate(5)
        SiteZip("TX261214.zip", 1, "")

        Dim log As String = RunBHF()

        Assert.Contains("File " & SaveFolder & "Extracted\20261214.txt was found but is empty", log)
        Assert.True(File.Exists(SaveFolder & "Backup/TX261214.zip"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Dispose()
    End Sub
End Class
