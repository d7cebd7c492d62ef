Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SettingsManageabilityAttribute(Global.System.Configuration.SettingsManageability.Roaming),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ftp://ftp.gardatix.example")>  _
        Public Property FTPHost() As String
            Get
                Return CType(Me("FTPHost"),String)
            End Get
            Set
                Me("FTPHost") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ftpuser")>  _
        Public Property FTPUser() As String
            Get
                Return CType(Me("FTPUser"),String)
            End Get
            Set
                Me("FTPUser") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("FTP_PASSWORD")>  _
        Public Property FTPPwd() As String
            Get
                Return CType(Me("FTPPwd"),String)
            End Get
            Set
                Me("FTPPwd") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("/SwitchData/")>  _
        Public Property FTPDir() As String
            Get
                Return CType(Me("FTPDir"),String)
            End Get
            Set
                Me("FTPDir") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("/RENMEZA/Out/Claims/")>  _
        Public Property FTPOutDir() As String
            Get
                Return CType(Me("FTPOutDir"),String)
            End Get
            Set
                Me("FTPOutDir") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("\\DATABASESERVER\Biblioteek\Downloads\RENMEZA Incoming Files\")>  _
        Public Property FTPDownDir_RENMEZA() As String
            Get
                Return CType(Me("FTPDownDir_RENMEZA"),String)
            End Get
            Set
                Me("FTPDownDir_RENMEZA") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property UpdateFTPSite() As String
            Get
                Return CType(Me("UpdateFTPSite"),String)
            End Get
            Set
                Me("UpdateFTPSite") = value
            End Set
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=DATABASESERVER\SQLEXPRESS;Initial Catalog=priteBexEDI;Integrated Secur"& _ 
            "ity=True")>  _
        Public ReadOnly Property conEDI() As String
            Get
                Return CType(Me("conEDI"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=DATABASESERVER\SQLEXPRESS;Initial Catalog=db_priteBex_Prod;Integrated S"& _ 
            "ecurity=True")>  _
        Public ReadOnly Property conClaims() As String
            Get
                Return CType(Me("conClaims"),String)
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("\\DATABASESERVER\Biblioteek\Downloads\FTPDir.txt")>  _
        Public Property FTPDirFile() As String
            Get
                Return CType(Me("FTPDirFile"),String)
            End Get
            Set
                Me("FTPDirFile") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("\\DATABASESERVER\Biblioteek\Downloads\")>  _
        Public Property FTPDownDir() As String
            Get
                Return CType(Me("FTPDownDir"),String)
            End Get
            Set
                Me("FTPDownDir") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("\\DATABASESERVER\Biblioteek\Downloads\FTPLog.txt")>  _
        Public Property FTPLogFile() As String
            Get
                Return CType(Me("FTPLogFile"),String)
            End Get
            Set
                Me("FTPLogFile") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("\\DATABASESERVER\Biblioteek\Downloads\EDIFACT-Files\")>  _
        Public Property FTPDownDir_Switch() As String
            Get
                Return CType(Me("FTPDownDir_Switch"),String)
            End Get
            Set
                Me("FTPDownDir_Switch") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.FTPChecker.My.MySettings
            Get
                Return Global.FTPChecker.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

Namespace My
    
    Partial Friend NotInheritable Class MySettings
        
        Private Sub MySettings_SettingsLoaded(ByVal sender As Object, ByVal e As Global.System.Configuration.SettingsLoadedEventArgs) Handles Me.SettingsLoaded
            Dim lConString As String
            If My.Application.IsNetworkDeployed Then
                Dim PCName As String
                PCName = My.Computer.Name.ToUpper
                lConString = My.Settings.conClaims
                lConString = lConString.Replace("DALDANIA-VAIO", "DATABASESERVER\SQLEXPRESS")
                Me("conClaims") = lConString
                Me("conEDI") = lConString.Replace("db_priteBex_Prod", "priteBexEDI")
                If PCName = "TELDERIXSERVER" Or PCName = "BARRYLAPTOP" Or PCName = "DALDANIA-VAIO" Then
                    My.Settings.FTPDirFile = "C:\Downloads\FTPDir.txt"
                    My.Settings.FTPDownDir = "C:\Downloads\"
                    My.Settings.FTPLogFile = "C:\Downloads\FTPLog.txt"
                    My.Settings.FTPDownDir_RENMEZA = "C:\Downloads\RENMEZA Incoming Files\"
                    My.Settings.FTPDownDir_Switch = "C:\Downloads\EDIFACT-Files\"
                    lConString = lConString.Replace("DATABASESERVER\SQLEXPRESS", PCName)
                    Me("conClaims") = lConString
                    Me("conEDI") = lConString.Replace("db_priteBex_Prod", "priteBexEDI")
                Else
                    My.Settings.FTPDirFile = "\\DatabaseServer\Biblioteek\Downloads\FTPDir.txt"
                    My.Settings.FTPDownDir = "\\DatabaseServer\Biblioteek\Downloads\"
                    My.Settings.FTPLogFile = "\\DatabaseServer\Biblioteek\Downloads\FTPLog.txt"
                    My.Settings.FTPDownDir_RENMEZA = "\\DatabaseServer\Biblioteek\Downloads\RENMEZA Incoming Files\"
                    My.Settings.FTPDownDir_Switch = "\\DatabaseServer\Biblioteek\Downloads\EDIFACT-Files\"
                End If
            Else
                Dim PCName As String
                PCName = My.Computer.Name.ToUpper

                Select Case PCName
                    Case "BARRYLAPTOP"
                        lConString = My.Settings.conClaims
                        lConString = lConString.Replace("DALDANIA-VAIO", "BARRYLAPTOP").Replace("DATABASESERVER\SQLEXPRESS", "BARRYLAPTOP")
                        Me("conClaims") = lConString
                        Me("conEDI") = lConString.Replace("db_priteBex_Prod", "priteBexEDI")
                    Case "TELDERIXSERVER"
                        lConString = My.Settings.conClaims
                        lConString = lConString.Replace("DALDANIA-VAIO", "TelderixServer").Replace("DATABASESERVER\SQLEXPRESS", "TelderixServer")
                        Me("conClaims") = lConString
                        Me("conEDI") = lConString.Replace("db_priteBex_Prod", "priteBexEDI")
                    Case "DALDANIA-VAIO"
                        lConString = My.Settings.conClaims
                        lConString = lConString.Replace("DATABASESERVER\SQLEXPRESS", "DALDANIA-VAIO")
                        Me("conClaims") = lConString
                        Me("conEDI") = lConString.Replace("db_priteBex_Prod", "priteBexEDI")
                    Case "DATABASESERVER"
                        lConString = My.Settings.conClaims
                        lConString = lConString.Replace("DALDANIA-VAIO", "DATABASESERVER\SQLEXPRESS")
                        Me("conClaims") = lConString
                        Me("conEDI") = lConString.Replace("db_priteBex_Prod", "priteBexEDI")
                        My.Settings.FTPDirFile = "\\DatabaseServer\Biblioteek\Downloads\FTPDir.txt"
                        My.Settings.FTPDownDir = "\\DatabaseServer\Biblioteek\Downloads\"
                        My.Settings.FTPLogFile = "\\DatabaseServer\Biblioteek\Downloads\FTPLog.txt"
                        My.Settings.FTPDownDir_RENMEZA = "\\DatabaseServer\Biblioteek\Downloads\RENMEZA Incoming Files\"
                        My.Settings.FTPDownDir_Switch = "\\DatabaseServer\Biblioteek\Downloads\EDIFACT-Files\"

                End Select

            End If

        End Sub
    End Class
End Namespace
