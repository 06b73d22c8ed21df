Imports System.IO

''' <summary>
''' ProjectInstaller as the installer host's stand-in (stubs/ServiceProcess/ManagedInstallerClass.vb)
''' runs it, in the engine's own folder: a server with TeamLicense and no leftover procedure, and
''' no EmailEngineMonitor.exe beside the engine, so that ProjectInstaller shows no box.
''' </summary>
Public Class InstallerTests

    <Fact>
    Public Sub InstallWithArgsPatchesTheIniAndRecordsTheServiceAndUninstallRemovesIt()
        Dim server As String = Nothing
        Dim sql As Process = EngineRuns.StartSqlServer(server, "-d TeamLicense """ & EngineRuns.Root & "/001_EmailEngine/sql/TeamLicense.sql""")
        Dim dir As String = EngineRuns.CopyEngine("")
        Dim record As String = Path.Combine(dir, "services/MelraTix Email Engine")
        Environment.SetEnvironmentVariable("EMAILENGINE_SERVICES", Path.Combine(dir, "services"))
        Try
            ' In a domain of the engine's folder, so that ProjectInstaller patches that folder's ini.
            Dim domain As AppDomain = AppDomain.CreateDomain("installer", Nothing, dir, "", False)
            domain.SetData("args", {"/Args=" & server & "+=+mail.test+=+user+=+secret", dir & "/EmailEngine.exe"})
            domain.DoCallBack(AddressOf InstallHelper)
            AppDomain.Unload(domain)
            Dim ini As String = File.ReadAllText(Path.Combine(dir, "EmailEngine.ini"))
            Assert.Contains("ServerName=" & server & vbCrLf, ini)
            Assert.Contains("CustomMailServer=mail.test" & vbCrLf & "CustomMailUserName=user" & vbCrLf & "CustomMailPassword=secret" & vbCrLf, ini)
            Assert.Equal("MONO_IOMAP=all mono-service -l:" & dir & "/EmailEngine.exe.lock -d:" & dir & " " & dir & "/EmailEngine.exe" & vbLf, File.ReadAllText(Path.Combine(record, "command")))
            Assert.Equal("MelraTix E-mail Engine", File.ReadAllText(Path.Combine(record, "displayname")))

            Process.Start(New ProcessStartInfo("mono", "EmailEngine.exe /u") With {.UseShellExecute = False, .WorkingDirectory = dir}).WaitForExit()
            Assert.False(Directory.Exists(record))
        Finally
            Environment.SetEnvironmentVariable("EMAILENGINE_SERVICES", Nothing)
            sql.Kill()
            Directory.Delete(dir, True)
        End Try
    End Sub

    Private Shared Sub InstallHelper()
        System.Configuration.Install.ManagedInstallerClass.InstallHelper(CType(AppDomain.CurrentDomain.GetData("args"), String()))
    End Sub
End Class
