Imports System.Configuration.Install

''' <summary>
''' The installer's part: "install" or "uninstall", then NAME=VALUE pairs that go into the
''' context of a new CInstaller as CustomActionData does (TARGETDIR, RESET, RUNAPP,
''' TargetPlatform, VersionNT64).
''' </summary>
Public Module Example

    Public Sub Main(ByVal args_arr() As String)
        Dim installer_obj As New CInstaller()
        Dim state_obj As New Hashtable()

        installer_obj.Context = New InstallContext()
        For Each arg_str As String In args_arr.Skip(1)
            Dim pair_arr() As String = Split(arg_str, "=", 2)
            installer_obj.Context.Parameters(pair_arr(0)) = pair_arr(1)
        Next

        If (args_arr(0) = "install") Then
            installer_obj.Install(state_obj)
            installer_obj.Commit(state_obj)
        ElseIf (args_arr(0) = "uninstall") Then
            installer_obj.Uninstall(state_obj)
        End If
    End Sub

End Module
