Imports System.Runtime.InteropServices
''' <summary>
''' The Windows service control functions, structures and values that ProjectInstaller calls to
''' set the service's description and failure actions. Handles are held as Integer, as the
''' installer holds them. Windows only: advapi32 and kernel32 are Windows DLLs.
''' </summary>
Public Module Win32Api

    Public Enum ServiceControlManagerType As Integer
        SC_MANAGER_ALL_ACCESS = &HF003F
    End Enum

    Public Enum ACCESS_TYPE As Integer
        SERVICE_ALL_ACCESS = &HF01FF
    End Enum

    Public Enum ServiceType As Integer
        SERVICE_WIN32_OWN_PROCESS = &H10
        SERVICE_INTERACTIVE_PROCESS = &H100
    End Enum

    Public Enum ServiceStartType As Integer
        SERVICESTARTTYPE_NO_CHANGE = &HFFFFFFFF
    End Enum

    Public Enum ServiceErrorControl As Integer
        SERVICEERRORCONTROL_NO_CHANGE = &HFFFFFFFF
    End Enum

    Public Enum InfoLevel As Integer
        SERVICE_CONFIG_DESCRIPTION = 1
        SERVICE_CONFIG_FAILURE_ACTIONS = 2
    End Enum

    Public Enum SC_ACTION_TYPE As Integer
        SC_ACTION_RESTART = 1
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure SC_ACTION
        Public SCActionType As SC_ACTION_TYPE
        Public Delay As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SERVICE_DESCRIPTION
        Public lpDescription As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SERVICE_FAILURE_ACTIONS
        Public dwResetPeriod As Integer
        Public lpRebootMsg As String
        Public lpCommand As String
        Public cActions As Integer
        Public lpsaActions As IntPtr
    End Structure

    Public Declare Unicode Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManagerW" (ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As ServiceControlManagerType) As Integer
    Public Declare Function LockServiceDatabase Lib "advapi32.dll" (ByVal hSCManager As Integer) As Integer
    Public Declare Unicode Function OpenService Lib "advapi32.dll" Alias "OpenServiceW" (ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As ACCESS_TYPE) As Integer
    Public Declare Unicode Function ChangeServiceConfig Lib "advapi32.dll" Alias "ChangeServiceConfigW" (ByVal hService As Integer, ByVal dwServiceType As ServiceType, ByVal dwStartType As ServiceStartType, ByVal dwErrorControl As ServiceErrorControl, ByVal lpBinaryPathName As String, ByVal lpLoadOrderGroup As String, ByVal lpdwTagId As Integer, ByVal lpDependencies As String, ByVal lpServiceStartName As String, ByVal lpPassword As String, ByVal lpDisplayName As String) As Boolean
    Public Declare Unicode Function ChangeServiceConfig2 Lib "advapi32.dll" Alias "ChangeServiceConfig2W" (ByVal hService As Integer, ByVal dwInfoLevel As InfoLevel, ByRef lpInfo As SERVICE_DESCRIPTION) As Boolean
    Public Declare Unicode Function ChangeServiceConfig2 Lib "advapi32.dll" Alias "ChangeServiceConfig2W" (ByVal hService As Integer, ByVal dwInfoLevel As InfoLevel, ByRef lpInfo As SERVICE_FAILURE_ACTIONS) As Boolean
    Public Declare Sub CopyMemory Lib "kernel32.dll" Alias "RtlMoveMemory" (ByVal Destination As IntPtr, ByVal Source As SC_ACTION(), ByVal Length As Integer)
    Public Declare Function CloseServiceHandle Lib "advapi32.dll" (ByVal hSCObject As Integer) As Boolean
    Public Declare Function UnlockServiceDatabase Lib "advapi32.dll" (ByVal ScLock As Integer) As Boolean

End Module
