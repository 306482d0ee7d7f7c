Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' Instalador del servicio, tal como lo carga installutil.
''' </summary>
<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        ' Runs the service under the LocalSystem account, so installation asks for no user name or
        ' password.
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller With {.Account = System.ServiceProcess.ServiceAccount.LocalSystem}
        ' Registers the service as LorvaLio with automatic start, so Windows starts it at boot.
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller With {.ServiceName = "LorvaLio", .StartType = System.ServiceProcess.ServiceStartMode.Automatic}
        ' The base Installer runs each installer in this collection on install and on uninstall.
        Me.Installers.AddRange(New Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})
    End Sub

End Class
