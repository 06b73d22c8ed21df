' Stand-in for the Windows installer host (InstallUtil's ManagedInstallerClass.InstallHelper, which
' Mono does not implement) and for the service control manager's side of installing a service.
' Compiled into EmailEngine.exe, so that Main's /i and /u reach it: VB binds to a type in the
' project's own source before a referenced assembly's type of the same full name.
' InstallHelper takes InstallUtil's arguments: /name=value options (a bare /name is "true") into the
' InstallContext's parameters, /u to uninstall, the assembly's path last. It creates each
' RunInstaller(True) installer of that assembly, gives it that context and runs Install then Commit
' (Rollback where Install throws), or Uninstall. Each System.ServiceProcess.ServiceInstaller among
' its Installers (Mono's, whose Install does nothing) is recorded where stubs/ServiceProcess's
' ServiceController looks: the folder $EMAILENGINE_SERVICES/<service name> (default
' /tmp/emailengine-services/<service name>) holding
'   command      - mono-service running the assembly, its lock file <assembly>.lock
'   displayname  - the service's display name
' Uninstalling, or rolling back, deletes that folder.
Imports System.ComponentModel
Imports System.IO

Namespace Global.System.Configuration.Install

    Public Class ManagedInstallerClass

        Public Shared Sub InstallHelper(ByVal args() As String)
            Dim context As New InstallContext()
            For Each arg As String In args.Take(args.Length - 1)
                Dim pair() As String = arg.Substring(1).Split({"="c}, 2)
                context.Parameters(pair(0)) = If(pair.Length = 2, pair(1), "true")
            Next
            Dim assembly As String = Path.GetFullPath(args.Last())
            For Each t As Type In Reflection.Assembly.LoadFrom(assembly).GetTypes()
                If Not RunInstallerAttribute.Yes.Equals(TypeDescriptor.GetAttributes(t)(GetType(RunInstallerAttribute))) Then Continue For
                Dim installer As Installer = CType(Activator.CreateInstance(t), Installer)
                installer.Context = context
                Dim services As ServiceProcess.ServiceInstaller() = installer.Installers.OfType(Of ServiceProcess.ServiceInstaller)().ToArray()
                If context.Parameters.ContainsKey("u") Then
                    installer.Uninstall(Nothing)
                    Remove(services)
                    Continue For
                End If
                ' Recorded first, as the installer's own Install runs its ServiceInstaller first.
                For Each service As ServiceProcess.ServiceInstaller In services
                    Directory.CreateDirectory(Folder(service))
                    File.WriteAllText(Path.Combine(Folder(service), "command"), "MONO_IOMAP=all mono-service -l:" & assembly & ".lock -d:" & Path.GetDirectoryName(assembly) & " " & assembly & vbLf)
                    File.WriteAllText(Path.Combine(Folder(service), "displayname"), service.DisplayName)
                Next
                Dim state As New Hashtable()
                Try
                    installer.Install(state)
                Catch
                    installer.Rollback(state)
                    Remove(services)
                    Throw
                End Try
                installer.Commit(state)
            Next
        End Sub

        Private Shared Sub Remove(ByVal services As ServiceProcess.ServiceInstaller())
            For Each service As ServiceProcess.ServiceInstaller In services
                Directory.Delete(Folder(service), True)
            Next
        End Sub

        Private Shared Function Folder(ByVal service As ServiceProcess.ServiceInstaller) As String
            Dim root As String = Environment.GetEnvironmentVariable("EMAILENGINE_SERVICES")
            If String.IsNullOrEmpty(root) Then root = "/tmp/emailengine-services"
            Return Path.Combine(root, service.ServiceName)
        End Function
    End Class

End Namespace
