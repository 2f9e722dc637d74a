Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' The installer's part (Example.Main) drives a CInstaller with TARGETDIR at the stand-ins that
''' the build puts beside the tests; each test reads their log back. One class, so these never run
''' in parallel.
''' </summary>
Public Class CInstallerTests

    ' TARGETDIR ends with a separator, as the installer gives it; the test domain's base has none.
    Private ReadOnly target_str As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
    Private ReadOnly log_str As String = Path.Combine(target_str, "stand-ins.log")

    Public Sub New()
        File.Delete(log_str)
    End Sub

    ''' <summary>
    ''' The stand-ins' lines once count_int of them are there, or after 3 s.
    ''' </summary>
    Private Function StandInLines(ByVal count_int As Integer) As String()
        Dim lines_arr() As String = {}
        Dim watch_obj As Stopwatch = Stopwatch.StartNew

        Do While lines_arr.Length < count_int And watch_obj.ElapsedMilliseconds < 3000
            Thread.Sleep(100)
            If File.Exists(log_str) Then lines_arr = File.ReadAllLines(log_str)
        Loop
        Return lines_arr
    End Function

    <Fact>
    Public Sub CommitResetsAdminAndRestartsApp()
        Example.Main({"install", "TARGETDIR=" & target_str, "RESET=1", "RUNAPP=1"})
        Assert.Equal({"PredatorAdmin /RESET", "Predator /RESTART"}, StandInLines(2))
    End Sub

    <Fact>
    Public Sub CommitWithResetOnlyLeavesAppAlone()
        Example.Main({"install", "TARGETDIR=" & target_str, "RESET=1"})
        Assert.Equal({"PredatorAdmin /RESET"}, StandInLines(2))
    End Sub

    <Fact>
    Public Sub UninstallStopsAdminWhenGuiLockIsFree()
        Example.Main({"uninstall", "TARGETDIR=" & target_str})
        Assert.Equal({"PredatorAdmin /STOP"}, StandInLines(1))

        Dim sem_obj As New CSemaphore(Common.GUI_SEMAPHORE_NAME, 0)
        Assert.True(sem_obj.Lock())
        sem_obj.Unlock()
    End Sub

End Class
