' Hooks an installer into setup's commit and uninstall phases. After commit it either warns that a
' 32-bit package is on 64-bit Windows, or relaunches the helper executables the setup flagged. On
' uninstall it waits until the GUI process releases its named semaphore and then stops the admin
' executable. All inputs come from custom action data, read through the default indexer.
Imports System.ComponentModel
Imports System.Configuration.Install

<RunInstaller(True)> Public Class CInstaller
    Inherits Installer

    Private components As System.ComponentModel.IContainer

    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so the base installer is disposed even if disposing the container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()
        MyBase.New
        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    Public Overrides Sub Commit(ByVal savedState As IDictionary)
        MyBase.Commit(savedState)

        ' Only a 32-bit package on 64-bit Windows takes the warning path, and that path skips both
        ' relaunches.
        If (TargetPlatform = "x86" And RunningPlatform = "x64") Then
            MsgBox("You are running a 64-bit edition of Windows," & vbCrLf & _
                   "but this installer is for 32-bit platforms only." & vbCrLf & _
                   "Uninstall Predator, and reinstall it using the 64-bit installer" & vbCrLf & _
                   "available at http://www.software-vendor.example/predator", _
                    MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, "PREDATOR ERROR")
        Else
            Dim exe_str As String

            ' Check if PredatorAdmin is required to be restarted.
            If (Me("RESET") = "1") Then
                ' TARGETDIR is joined with no separator, so it must already end in a backslash,
                ' e.g. "C:\App\" gives "C:\App\PredatorAdmin.exe".
                exe_str = Me("TARGETDIR") & "PredatorAdmin.exe"
                Common.Exec(exe_str, "/RESET", 10)
            End If

            ' Check if Predator is required to be restarted.
            If (Me("RUNAPP") = "1") Then
                exe_str = Me("TARGETDIR") & "Predator.exe"
                Common.Exec(exe_str, "/RESTART", 0)
            End If
        End If
    End Sub

    Public Overrides Sub Uninstall(ByVal stateSaver As IDictionary)
        MyBase.Uninstall(stateSaver)

        ' Check if Predator is currently running.
        Dim sem_obj As CSemaphore = New CSemaphore(Common.GUI_SEMAPHORE_NAME, 5000)
        Dim exe_str As String
        Dim retry_bool As Boolean

        Do
            ' Lock succeeds only if no other process holds the semaphore within 5000 ms. It is
            ' released at once, because only the check matters here.
            If (sem_obj.Lock = True) Then
                sem_obj.Unlock()
                retry_bool = False
            Else
                ' Cancel also ends the loop, so the admin executable is still stopped even while
                ' the GUI runs.
                retry_bool = (MsgBox("Another version of Predator is still running." & vbCrLf & "Exit Predator now and click Retry.", _
                        MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, _
                        "Predator Removal Warning") = MsgBoxResult.Retry)
            End If
        Loop While (retry_bool)

        ' Stop PredatorAdmin.
        exe_str = Me("TARGETDIR") & "PredatorAdmin.exe"
        Common.Exec(exe_str, "/STOP", 10)
    End Sub

    ''' <summary>
    ''' As the default property, Me("NAME") returns the context parameter of that name, i.e. a
    ''' custom action data entry.
    ''' </summary>
    Default Friend ReadOnly Property CustomActionData(ByVal name_str As String) As String
        Get
            Return Me.Context.Parameters(name_str)
        End Get
    End Property

    Private ReadOnly Property TargetPlatform() As String
        Get
            Return (Me("TargetPlatform"))
        End Get
    End Property

    Private ReadOnly Property RunningPlatform() As String
        Get
            ' Val turns the text into a number: "601" gives x64, while an empty value gives 0 and
            ' so x86.
            Return (IIf(Val(Me("VersionNT64")) > 0, "x64", "x86"))
        End Get
    End Property

End Class
