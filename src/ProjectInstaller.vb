' Registers the service as an automatically started LocalSystem service, then reopens it after
' installation through the Win32 service-control API to set options the managed installer does not
' expose. The AfterInstall handler opens the service manager, locks its database and opens the
' service by the name set in InitializeComponent. It then applies an interactive own-process
' service type, a description and three restart failure actions. The Finally block releases the
' action buffer, the service handle, the lock and the manager handle, in that order.
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
<System.ComponentModel.RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Base disposal sits in Finally so it still runs if disposing the component container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.ServiceName = "RalraDor"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
        'Add initialization code after the call to InitializeComponent
    End Sub

    ''' <summary>
    ''' Runs only after the service is registered, so OpenService can find it; the literal name must
    ''' match ServiceName in InitializeComponent.
    ''' </summary>
    Private Sub ServiceInstaller1_AfterInstall(sender As Object, e As System.Configuration.Install.InstallEventArgs) Handles ServiceInstaller1.AfterInstall

        ' Holds three entries, indexes 0 to 2; cActions is taken from Length, so resizing this
        ' array changes how many failure actions are registered.
        Dim aActions(0 To 2) As SC_ACTION
        Dim bSuccess As Boolean
        Dim hSCManager As Integer
        Dim hLock As Integer
        Dim hService As Integer
        Dim bCloseSuccess As Boolean
        Dim bUnlockSuccess As Boolean
        Dim pActions As IntPtr

        Try
            hSCManager = OpenSCManager(vbNullString, vbNullString, ServiceControlManagerType.SC_MANAGER_ALL_ACCESS)
            ' Handles are held as Integer and any value below 1 counts as failure; each thrown
            ' exception still passes through the Finally cleanup.
            If hSCManager < 1 Then

                Throw New System.Exception("Unable to open the Services Manager.")

            End If
            ' The database lock is held from here until the Finally block, covering every
            ' configuration change below.
            hLock = LockServiceDatabase(hSCManager)
            If hLock < 1 Then
                Throw New System.Exception("Unable to lock the Services Manager.")
            End If
            hService = OpenService(hSCManager, "RalraDor", ACCESS_TYPE.SERVICE_ALL_ACCESS)
            If hService < 1 Then

                Throw New System.Exception("Unable to open the Service for modification.")

            End If

            'Change the Services type ability to interact with the Desktop
            bSuccess = ChangeServiceConfig(hService, ServiceType.SERVICE_INTERACTIVE_PROCESS Or ServiceType.SERVICE_WIN32_OWN_PROCESS, ServiceStartType.SERVICESTARTTYPE_NO_CHANGE, ServiceErrorControl.SERVICEERRORCONTROL_NO_CHANGE, vbNullString, vbNullString, 0, vbNullString, vbNullString, vbNullString, vbNullString)

            ' The NO_CHANGE constants and null strings leave start type, error control, path,
            ' account and dependencies as installed, so only the service type changes.
            If Not bSuccess Then
                Throw New System.Exception("Unable to change the Service settings.")
            End If

            Dim udtDescription As SERVICE_DESCRIPTION

            'Change the Services description
            udtDescription.lpDescription = "Network Monitoring Application. Configuration is performed through the Zenbenex Ping Monitor.exe application. Uninstall and reinstall the service after changing the settings to apply the settings to the service."

            bSuccess = ChangeServiceConfig2(hService, InfoLevel.SERVICE_CONFIG_DESCRIPTION, udtDescription)
            If Not bSuccess Then
                Throw New System.Exception("Unable to set the Service description.")
            End If

            Dim udtFailureActions As SERVICE_FAILURE_ACTIONS

            'Deal with the setup of the Service Failure actions
            udtFailureActions.dwResetPeriod = 600
            ' dwResetPeriod is in seconds, so 600 resets the failure count after 10 minutes
            ' without a failure.
            udtFailureActions.lpRebootMsg = "Service failed to start! Rebooting..."
            udtFailureActions.lpCommand = "SomeCommand.exe Param1 Param2"
            udtFailureActions.cActions = aActions.Length


            'Setup parameters for Service action #1
            aActions(0).Delay = 20000
            ' Delay is in milliseconds, so this restart waits 20000 ms, which is 20 seconds;
            ' failures after the third reuse the last entry.
            aActions(0).SCActionType = SC_ACTION_TYPE.SC_ACTION_RESTART

            'Setup parameters for Service action #2
            aActions(1).Delay = 20000
            aActions(1).SCActionType = SC_ACTION_TYPE.SC_ACTION_RESTART

            'Setup parameters for Service action #3
            aActions(2).Delay = 20000
            aActions(2).SCActionType = SC_ACTION_TYPE.SC_ACTION_RESTART

            ' The failure-actions struct needs a pointer to unmanaged memory.
            pActions = Marshal.AllocHGlobal(Marshal.SizeOf(New SC_ACTION) * aActions.Length)
            ' Copies all three structures as one contiguous block, which is the array layout
            ' lpsaActions points to; the byte count is SizeOf(SC_ACTION) times 3.
            CopyMemory(pActions, aActions, Marshal.SizeOf(New SC_ACTION) * aActions.Length)
            ' The buffer must stay allocated until ChangeServiceConfig2 has read it, which is why
            ' it is freed only in Finally.
            udtFailureActions.lpsaActions = pActions

            bSuccess = ChangeServiceConfig2(hService, InfoLevel.SERVICE_CONFIG_FAILURE_ACTIONS, udtFailureActions)

            If Not bSuccess Then
                Throw New System.Exception("Unable to set the Service failure actions.")
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Marshal.FreeHGlobal(pActions)
            ' A handle that was never opened stays 0, so the > 0 checks skip closing it.
            If hService > 0 Then
                bCloseSuccess = CloseServiceHandle(hService)
            End If
            bUnlockSuccess = UnlockServiceDatabase(hLock)
            If hSCManager > 0 Then
                bCloseSuccess = CloseServiceHandle(hSCManager)
            End If
        End Try

    End Sub


End Class
