''' <summary>
''' STA-threaded entry point whose only action is calling ReadFTPDir with "Switch".
''' </summary>
Module StartFTPChecker
    <STAThread()> _
    Public Sub Main()
        Call FTPCheckerMainClass.ReadFTPDir("Switch")
    End Sub
End Module
