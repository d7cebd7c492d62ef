''' <summary>
''' Entry point that calls ReadFTPDir with "BHF" and then ImportBHF, strictly in that order.
''' </summary>
Public Class StartBHFImport
    Public Shared Sub Main()
        Call FTPCheckerMainClass.ReadFTPDir("BHF")
        Call FTPCheckerMainClass.ImportBHF()
    End Sub
End Class
