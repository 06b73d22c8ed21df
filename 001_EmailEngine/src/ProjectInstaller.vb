Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.IO
Imports System.Data.SqlClient

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'This call is required by the Component Designer.
    Private components As System.ComponentModel.IContainer

    'Reserved for Component Designer.  DO NOT EDIT
    'If using the Component Designer, modify using the same.
    Friend WithEvents ProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller As System.ServiceProcess.ServiceInstaller

    'NOTE: The following procedure is required by the Component Designer.  DO NOT MODIFY.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'ProcessInstaller
        '
        Me.ProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ProcessInstaller.Password = Nothing
        Me.ProcessInstaller.Username = Nothing
        '
        'ServiceInstaller
        '
        Me.ServiceInstaller.Description = "Sends E-mails Created Through MelraTix"
        Me.ServiceInstaller.DisplayName = "MelraTix E-mail Engine"
        Me.ServiceInstaller.ServiceName = "MelraTix Email Engine"
        Me.ServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ProcessInstaller, Me.ServiceInstaller})

    End Sub
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        ' adds optional named arguments in the app.ini
        Dim args As String = Me.Context.Parameters("Args") 'Args=ServerName+=+CustomMailServer+=+UserName+=+Password - NOT Escaped

        Dim app_ini As String = My.Computer.FileSystem.ReadAllText(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName) & "/EmailEngine.ini")
        Dim argPos As Integer = -1
        If args IsNot Nothing Then
            argPos = args.IndexOf("+=+")
        End If
        Dim SQLServerName As String = ""
        If argPos >= 0 Then
            ' put each string in fields
            SQLServerName = args.Substring(0, argPos)
            app_ini = app_ini.Replace("ServerName=", "ServerName=" & SQLServerName)

            Dim curArg = argPos + 3
            Dim nextArg As Integer = args.IndexOf("+=+", curArg)
            If nextArg >= 0 Then
                app_ini = app_ini.Replace("CustomMailServer=", "CustomMailServer=" & args.Substring(curArg, nextArg - curArg))
                curArg = args.IndexOf("+=+", nextArg + 3)
                If curArg >= 0 Then
                    app_ini = app_ini.Replace("CustomMailUserName=", "CustomMailUserName=" & args.Substring(nextArg + 3, curArg - nextArg - 3))
                    app_ini = app_ini.Replace("CustomMailPassword=", "CustomMailPassword=" & args.Substring(curArg + 3))
                End If
            End If
        End If
        My.Computer.FileSystem.WriteAllText(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName) & "/EmailEngine.ini", app_ini, False)

        If String.IsNullOrEmpty(SQLServerName) Then
            MsgBox("Warning: No SQL Server specified.")
            Return
        End If

        Try
            Using SqlData As New SqlDataAdapter("SELECT Count(*) FROM [master].dbo.sysdatabases WHERE Name = 'TeamLicense'", String.Format("Data Source={0};Persist Security Info=True;User ID=MelraTixAppUser;Password=YOUR_PASSWORD", SQLServerName)), Connection As SqlConnection = SqlData.SelectCommand.Connection
                SqlData.SelectCommand.CommandTimeout = 0
                If SqlData.SelectCommand.Connection.State = ConnectionState.Closed Then
                    SqlData.SelectCommand.Connection.Open()
                End If
                If SqlData.SelectCommand.ExecuteScalar() = 0 Then
                    MsgBox("Warning: Specified server (" & SQLServerName & ") does not contain a TeamLicense database.")
                    Return
                Else
                    SqlData.SelectCommand.CommandText = "USE [TeamLicense]"
                    SqlData.SelectCommand.ExecuteNonQuery()

                    SqlData.SelectCommand.CommandText = "SELECT Count(*) FROM sysobjects WHERE Type = 'P' AND Name = 'SYS_GetAvailableEmails'"
                    If SqlData.SelectCommand.ExecuteScalar() > 0 Then
                        MsgBox("Warning: Specified server may already have an instance of E-mail Engine running or the previous instance was incorrectly shutdown.")
                        SqlData.SelectCommand.CommandText = "SELECT Text FROM syscomments WHERE ID = Object_ID('SYS_GetAvailableEmails','P')"
                        Dim text As String = CType(SqlData.SelectCommand.ExecuteScalar(), String)

                        argPos = text.IndexOf(ControlChars.Lf)
                        argPos = text.IndexOf(ControlChars.Lf, argPos + 1)
                        MsgBox("Warning: Possible location of already installed Engine:" & vbCrLf & text.Substring(0, argPos))
                    End If
                End If
            End Using
        Catch ex As Exception
            MsgBox("Warning: could not verify SQL server: " & SQLServerName & vbCrLf & ex.Message)
        End Try
        Try
            Call Shell(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName) & "/EmailEngineMonitor.exe", AppWinStyle.Hide)
        Catch ex As Exception
        End Try
    End Sub
End Class
