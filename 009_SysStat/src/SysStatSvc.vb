Imports System.ServiceProcess
Imports ValvoVex.DMZ.Core
Imports System.Diagnostics
Imports ValvoVex.DMZ.ClassLib.Settings

Public Class SysStatSvc
    Inherits System.ServiceProcess.ServiceBase

    Private objSysStat As SysStat = Nothing

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SysStatSvc}

        ' Run blocks until the service stops, so Main returns only after that.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = SERVICE_NAME
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        objSysStat = New SysStat()
        objSysStat.Run()

    End Sub

    Protected Overrides Sub OnStop()


        ' The field is Nothing until OnStart has created a SysStat, so the check keeps Shutdown
        ' off a null reference.
        If objSysStat IsNot Nothing Then
            objSysStat.Shutdown()
        End If
        ' Clearing the field makes a later OnStart build a fresh SysStat instead of reusing a
        ' shut-down one.
        objSysStat = Nothing

    End Sub

End Class
