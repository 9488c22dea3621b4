Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Dispose checks this for Nothing because InitializeComponent never assigns it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These defaults are Shared and not ReadOnly, so an assignment anywhere changes them for every
    ''' instance and every thread at once.
    ''' </summary>
    Private Shared DEFAULT_MIN_PASSWORD_LENGTH As Int32 = 8
    Private Shared DEFAULT_MAX_PASSWORD_LENGTH As Int32 = 10

    Private Shared PASSWORD_CHARS_LCASE As String = "abcdefghijkmnpqrstuvwxyz"
    Private Shared PASSWORD_CHARS_UCASE As String = "ABCDEFGHJKLMNPQRSTUVWXYZ"
    Private Shared PASSWORD_CHARS_NUMERIC As String = "23456789"
    Private Shared PASSWORD_CHARS_SPECIALCHARS As String = ""

    ''' <summary>
    ''' Look-alike characters left out of the sets above are kept here separately.
    ''' </summary>
    Private Shared PASSWORD_CHARS_AMBIGUOUS_LCASE As String = "l"
    ''' <summary>
    ''' Each ambiguous set holds a single character; o, O and 0, which the main sets also omit,
    ''' appear in none of them.
    ''' </summary>
    Private Shared PASSWORD_CHARS_AMBIGUOUS_UCASE As String = "I"
    Private Shared PASSWORD_CHARS_AMBIGUOUS_NUMERIC As String = "1"

    ''' <summary>
    ''' Starts empty, and SqlConnection.Open throws InvalidOperationException while its connection
    ''' string is empty, so this has to be filled before any database call.
    ''' </summary>
    Public strDBConnectionString As String = ""

    Public strMailServer As String = ""
    Public strMailServerPort As Integer = 0
    Public strSyslogServer As String = ""
    Public strSyslogServerPort As Integer = 0
    Public boolMB_SendViaMB As Boolean = False
    Public strMB_UserName As String = ""
    Public strMB_Password As String = ""
    Public strMB_DomainName As String = ""
    Public strVersion As String = ""
    Public strSiteURL As String = ""
    Public strMB_SMTPAddress As String = ""
    ''' <summary>
    ''' These start as empty arrays rather than Nothing, so reading Length gives 0 while they are
    ''' unset.
    ''' </summary>
    Public EncryptionKey As Byte() = New Byte() {}
    Public HMACKey As Byte() = New Byte() {}
    Public boolFormsBasedAuthentication As Boolean = False

    Public strADSyncSchedule As String = ""
    Public boolADSyncAutoAddUsers As Boolean = False

    Public boolPassword_Reset_Recommended_Password_List As Boolean = False
    Public boolPassword_Reset_Recommended_Password As Boolean = False
    Public boolAccess_to_Password_List_Removed As Boolean = False
    Public boolAccess_to_Password_List_Granted As Boolean = False
    Public boolAccess_to_Password_Removed As Boolean = False
    Public boolExcessive_Activity_Report As Boolean = False
    Public boolDelta_Permissions_Report As Boolean = False
    Public boolBackupSuccess As Boolean = False
    Public boolBackupFailure As Boolean = False
    Public boolNew_User_Account As Boolean = False
    Public boolLicense_Restriction As Boolean = False

    Public PassiveNode As String = ""
    Public boolSyncADEnabledStatus As Boolean = False
    Public intSyncADDeleteStatus As Integer = 2
    Public intTotalNumberOfAccountsToAdd As Integer = 0

    Public strGlobalSecurityGroupName As String = ""
    Public boolUserExistsInADSecurityGroup As String = ""
    ''' <summary>
    ''' Within this class the unqualified name CultureInfo means this String field, so the
    ''' System.Globalization.CultureInfo type has to be written with its full name here.
    ''' </summary>
    Public CultureInfo As String = ""
    Public UserCultureInfo As String = ""
    Public boolUser_Account_Disabled As Boolean = False
    Public boolUser_Account_Enabled As Boolean = False

    Public HACheckForImages As Integer = 5
    Public PasswordstatePath As String = ""
    Public ExcessiveEvents As Integer = 0
    Public ExcessiveMinutes As Integer = 0
    ''' <summary>
    ''' This is a separate field from PasswordstatePath above; assigning one leaves the other
    ''' unchanged.
    ''' </summary>
    Public strPasswordstatePath As String = ""
    Public boolMailTLS As Boolean = False

    Public BackupsToKeep As Integer = 0
    Public BackupsEnabled As Boolean = False
    Public BackupStartTime As String = ""
    Public BackupInterval As Integer = 0
    Public BackupFilePath As String = ""
    Public BackupUserName As String = ""
    Public BackupPassword As String = ""
    Public BackupStatus As String = ""
    Public BackupFileName As String = ""
    Public ExcludeDBBackup As String = ""

    Public ADSyncInterval As Integer = 0
    ''' <summary>
    ''' Unlike most flags in this class, this one defaults to True.
    ''' </summary>
    Public EnableADSync As Boolean = True
    Public boolValidateADPasswordsInSync As Boolean = False
    ''' <summary>
    ''' Defaults to True, while MobileAccessPermissionsDefault below is a separate field that
    ''' defaults to False; a value written to one is never seen through the other.
    ''' </summary>
    Public boolMobileAccessPermissionsDefault As Boolean = True

    ''' <summary>
    ''' These are separate from strMB_DomainName and strMB_UserName above, and each pair is assigned
    ''' independently.
    ''' </summary>
    Public MB_DomainName As String = ""
    Public MB_UserName As String = ""
    Public ProxyUserName As String = ""
    Public boolMobileClient As Boolean = False

    Public boolLicenseRestrictionEmailSent As Boolean = False
    Public intPasswordGenComplianceRetries As Integer = 0
    Public BadPasswordStrengthIndicator As Integer = 0
    Public UseRegExMatchingBadPasswords As Boolean = False
    Public ShowRecentActivityGridTo As String = ""

    Public ADNoSecurityGroups As Integer = 1
    Public MaxReportSize As Integer = 0
    Public ADReadPassword As String = ""
    Public ADUpdateUserID As String = ""
    Public ADUpdatePassword As String = ""
    ''' <summary>
    ''' A hex RGB colour in #RRGGBB form, here red 0, green 128 and blue 175.
    ''' </summary>
    Public BaseColor As String = "#0080af"

    Public ADSyncInProgress As Boolean = False
    Public HasScriptBeenRun As Boolean = False
    Public DelayPasswordResetTasks As Integer = 0
    Public boolDiscoveryJobResults As Boolean = False

    Public intSecurityGroupSyncPause As Integer = 0

    Public boolSelfDestructMessageRead As Boolean = False
    Public EnableADSyncDebug As Boolean = False
    Public MSAAccountInUse As Boolean = False

    Public ManagedHostOfflineDays As Integer = 0
    Public ManagedHostOfflineProcess As Integer = 0
    Public UnmanagedHostOfflineDays As Integer = 0
    Public UnmanagedHostOfflineProcess As Integer = 0
    Public HBPingRequests As Integer = 0
    Public HBPingTimeout As Integer = 0
    Public HBOpenPortTimeout As Integer = 0
    ''' <summary>
    ''' 32 matches the default data size of the Windows ping command.
    ''' </summary>
    Public PingPacketSize As Integer = 32

    Public OpenTimeout As Integer = 0
    Public OperationTimeout As Integer = 0

    Public MainenanceModeEnabled As Boolean = False
    Public boolAddPrivatePasswordList As Boolean = False
    Public PrivatePasswordListTitle As String = ""
    Public MobileAccessPermissionsDefault As Boolean = False
    Public FIPSMode As Boolean = False
    Public TOTPDefaultTimeStep As Integer = 0
    Public HOTPDefaultOTPDigits As Integer = 0

    Public boolAddSharedPasswordList As Boolean = False
    Public SharedPasswordListTitle As String = ""
    Public NewPasswordListPermissions As String = ""
    Public boolPasswordResetQueueProcessing As Boolean = False

    Public ODPNETFolder As String = ""

    ''' <summary>
    ''' These values must match the Win32 LOGON32_LOGON_* and LOGON32_PROVIDER_* constants that
    ''' LogonUser expects.
    ''' </summary>
    Public Const LOGON32_LOGON_INTERACTIVE As Int32 = 2
    Public Const LOGON32_LOGON_NETWORK As Int32 = 3
    Public Const LOGON32_LOGON_BATCH As Int32 = 4
    Public Const LOGON32_LOGON_SERVICE As Int32 = 5
    Public Const LOGON32_LOGON_UNLOCK As Int32 = 7
    ''' <summary>
    ''' Unlike plain LOGON32_LOGON_NETWORK, this logon type keeps the password in the logon session,
    ''' so the token can reach other network resources.
    ''' </summary>
    Public Const LOGON32_LOGON_NETWORK_CLEARTEXT As Int32 = 8
    ''' <summary>
    ''' With this type, LogonUser returns a token that keeps the caller's local identity and uses
    ''' the supplied credentials only for outbound network connections. Windows supports it only
    ''' with LOGON32_PROVIDER_WINNT50.
    ''' </summary>
    Public Const LOGON32_LOGON_NEW_CREDENTIALS As Int32 = 9

    ''' <summary>
    ''' Integer and Int32 are the same 32-bit type in Visual Basic, so this declaration matches the
    ''' others.
    ''' </summary>
    Public Const LOGON32_PROVIDER_DEFAULT As Integer = 0
    Public Const LOGON32_PROVIDER_WINNT35 As Int32 = 1
    Public Const LOGON32_PROVIDER_WINNT40 As Int32 = 2
    Public Const LOGON32_PROVIDER_WINNT50 As Int32 = 3

    ''' <summary>
    ''' Returns nonzero on success. With SetLastError, Marshal.GetLastWin32Error gives the failure
    ''' code after a zero return. The handle written to phToken must be closed with CloseHandle.
    ''' </summary>
    <DllImport("advapi32.DLL", SetLastError:=True)>
    Public Shared Function LogonUser(lpszUserName As String, lpszDomain As String, lpszPassword As String,
                                     dwLogonType As Integer, dwLogonProvider As Integer, ByRef phToken As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, and DataTable is not thread-safe
    ''' for writes, so handlers that fill or change these shared tables must not run at the same
    ''' time.
    ''' </summary>
    Public UserAccounts_DataTable As New DataTable
    ''' <summary>
    ''' Each table starts with no columns or rows, so a schema has to be added before any row can
    ''' be.
    ''' </summary>
    Public SecurityGroupsMembership_PS_DataTable As New DataTable
    Public SecurityGroupsMembership_AD_DataTable As New DataTable
    Public SecurityGroupsMembership_AD_Combined_DataTable As New DataTable
    Public SecurityGroupProcessed As New DataTable

    'Overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' disposing is False when this is reached from a finalizer, where other managed
            ' objects may already be finalized, and AndAlso then stops before touching components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Finally makes the base Dispose run even if components.Dispose throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        ' Run takes an array so one process can host several services. MTAThread puts this thread
        ' in the multithreaded apartment before any service starts.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New PasswordstateService}

        ' Blocks until the service stops. The process has to be started by the Service Control
        ' Manager.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Process_Timer = New System.Timers.Timer()
        Me.Initialise_Timer = New System.Timers.Timer()
        Me.CheckDBChanges_Timer = New System.Timers.Timer()
        Me.HACheckForImages_Timer = New System.Timers.Timer()
        Me.BackupTimer = New System.Timers.Timer()
        Me.ADSyncTimer = New System.Timers.Timer()
        Me.PasswordResetTimer = New System.Timers.Timer()
        Me.MobileClientTimer = New System.Timers.Timer()
        Me.ScheduledReportsTimer = New System.Timers.Timer()
        Me.HATimer1 = New System.Timers.Timer()
        Me.DiscoveryTimer = New System.Timers.Timer()
        Me.FolderPermissionsTimer = New System.Timers.Timer()
        Me.HostHeartbeatTimer = New System.Timers.Timer()
        Me.AccountHeartbeatTimer = New System.Timers.Timer()
        Me.MaintenanceModeTimer = New System.Timers.Timer()
        Me.CleanupUploadTimer = New System.Timers.Timer()
        CType(Me.Process_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckDBChanges_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HACheckForImages_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BackupTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ADSyncTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PasswordResetTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MobileClientTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ScheduledReportsTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HATimer1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DiscoveryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FolderPermissionsTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HostHeartbeatTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AccountHeartbeatTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MaintenanceModeTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CleanupUploadTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Process_Timer
        '
        Me.Process_Timer.Interval = 60000R
        '
        'Initialise_Timer
        '
        Me.Initialise_Timer.Interval = 60000R
        '
        'CheckDBChanges_Timer
        '
        Me.CheckDBChanges_Timer.Interval = 300000R
        '
        'HACheckForImages_Timer
        '
        Me.HACheckForImages_Timer.Interval = 5000R
        '
        'BackupTimer
        '
        Me.BackupTimer.Interval = 60000R
        '
        'ADSyncTimer
        '
        Me.ADSyncTimer.Interval = 60000R
        '
        'PasswordResetTimer
        '
        Me.PasswordResetTimer.Interval = 60000R
        '
        'MobileClientTimer
        '
        Me.MobileClientTimer.Interval = 900000R
        '
        'ScheduledReportsTimer
        '
        Me.ScheduledReportsTimer.Interval = 60000R
        '
        'HATimer1
        '
        Me.HATimer1.Interval = 60000R
        '
        'DiscoveryTimer
        '
        Me.DiscoveryTimer.Interval = 60000R
        '
        'FolderPermissionsTimer
        '
        Me.FolderPermissionsTimer.Interval = 60000R
        '
        'HostHeartbeatTimer
        '
        Me.HostHeartbeatTimer.Interval = 60000R
        '
        'AccountHeartbeatTimer
        '
        Me.AccountHeartbeatTimer.Interval = 60000R
        '
        'MaintenanceModeTimer
        '
        Me.MaintenanceModeTimer.Enabled = True
        Me.MaintenanceModeTimer.Interval = 60000R
        '
        'CleanupUploadTimer
        '
        Me.CleanupUploadTimer.Enabled = True
        Me.CleanupUploadTimer.Interval = 300000R
        '
        'PasswordstateService
        '
        Me.ServiceName = "Passwordstate Service"
        CType(Me.Process_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckDBChanges_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HACheckForImages_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BackupTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ADSyncTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PasswordResetTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MobileClientTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ScheduledReportsTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HATimer1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DiscoveryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FolderPermissionsTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HostHeartbeatTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AccountHeartbeatTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MaintenanceModeTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CleanupUploadTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Intervals are in milliseconds: 60000 is one minute, 300000 five minutes, 900000 fifteen
    ''' minutes and 5000 five seconds. AutoReset stays at its default of True, so a handler that
    ''' runs longer than its interval can overlap its own next tick.
    ''' </summary>
    Friend WithEvents Process_Timer As System.Timers.Timer
    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these fields, and assigning a new Timer to one
    ''' moves those handlers to the new object.
    ''' </summary>
    Friend WithEvents Initialise_Timer As System.Timers.Timer
    ''' <summary>
    ''' Ticks every five minutes, as CleanupUploadTimer does.
    ''' </summary>
    Friend WithEvents CheckDBChanges_Timer As System.Timers.Timer
    ''' <summary>
    ''' At 5000 ms this is the fastest timer, ticking twelve times a minute, so its handler has the
    ''' least time to finish before it overlaps itself.
    ''' </summary>
    Friend WithEvents HACheckForImages_Timer As System.Timers.Timer
    Friend WithEvents BackupTimer As System.Timers.Timer
    Friend WithEvents ADSyncTimer As System.Timers.Timer
    Friend WithEvents PasswordResetTimer As System.Timers.Timer
    ''' <summary>
    ''' At 900000 ms it ticks four times an hour, the slowest of these timers.
    ''' </summary>
    Friend WithEvents MobileClientTimer As System.Timers.Timer
    Friend WithEvents ScheduledReportsTimer As System.Timers.Timer
    Friend WithEvents HATimer1 As System.Timers.Timer
    Friend WithEvents DiscoveryTimer As System.Timers.Timer
    Friend WithEvents FolderPermissionsTimer As System.Timers.Timer
    Friend WithEvents HostHeartbeatTimer As System.Timers.Timer
    Friend WithEvents AccountHeartbeatTimer As System.Timers.Timer
    ''' <summary>
    ''' Only this timer and CleanupUploadTimer are enabled at design time; every other timer starts
    ''' stopped and must be enabled elsewhere.
    ''' </summary>
    Friend WithEvents MaintenanceModeTimer As System.Timers.Timer
    ''' <summary>
    ''' Enabled is set between BeginInit and EndInit, so System.Timers.Timer defers starting until
    ''' EndInit. The first tick comes five minutes after that, and MaintenanceModeTimer's first tick
    ''' comes one minute after.
    ''' </summary>
    Friend WithEvents CleanupUploadTimer As System.Timers.Timer

End Class
