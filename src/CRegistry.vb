' Wraps Microsoft.Win32.Registry for three hives behind string paths, plus a few application
' values kept under a fixed section key. The per-hive wrappers forward to private helpers, and
' every helper goes through open_reg_subkey, which maps RegistryTree to a hive root and turns any
' failure into Nothing. The helpers swallow exceptions and report success as Boolean, while the
' application-level members throw. Writes never create keys, so CreateLocalMachineAppKey must run
' before InstallPath or NewInstallationCode can be set, whereas RunDays creates its key itself.
Imports System.Runtime.InteropServices

Friend Class CRegistry

    ''' <summary>
    ''' Root path shared by the HKLM and HKCU application values, which live in one fixed subkey
    ''' under it.
    ''' </summary>
    Friend Const REG_SECTION As String = "Software\PrideRio"
    Private Const REG_INSTALLCODE As String = "R10"
    Private Const REG_INSTALLPATH As String = "InstallPath"
    Private Const REG_RUNDAYS As String = "S10"

    ''' <summary>
    ''' Chooses the hive; open_reg_subkey maps each member to Registry.LocalMachine, CurrentUser or
    ''' Users.
    ''' </summary>
    Friend Enum RegistryTree
        LOCAL_MACHINE
        CURRENT_USER
        USERS
    End Enum

    ''' <summary>
    ''' GetUserSID calls this twice: first with empty buffers to learn the required sizes, then with
    ''' buffers of those sizes.
    ''' </summary>
    Private Declare Auto Function LookupAccountName Lib "advapi32.dll" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Integer, ByVal lpReferenceDomainName As String, ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean
    Private Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (ByVal Sid As IntPtr, ByRef StringSid As IntPtr) As Boolean

    Private Shared Trace_obj As TraceSwitch = New TraceSwitch("CRegistry", "CRegistry")

    ''' <summary>
    ''' Creates the section key first (create_reg_key needs its first path segment to exist already)
    ''' and then the fixed subkey. Either failure throws, so callers cannot overlook it.
    ''' </summary>
    Friend Shared Sub CreateLocalMachineAppKey()
        Dim done_bool As Boolean = False

        If (CreateLocalMachineKey(REG_SECTION)) Then
            done_bool = _
                CreateLocalMachineSubkey(REG_SECTION, "Predator(B)")
        End If

        If (done_bool = False) Then
            Throw New Exception("CRegistry.CreateLocalMachineAppKey() failed")
        End If
    End Sub

    Friend Overloads Shared Property InstallPath() As String
        Get
            Return GetLocalMachineValue(REG_SECTION & "\Predator(B)", REG_INSTALLPATH)
        End Get

        Set(ByVal value As String)
            ' SetLocalMachineValue does not create the key, so this throws unless
            ' CreateLocalMachineAppKey has already run.
            Dim done_bool As Boolean = SetLocalMachineValue(REG_SECTION & "\Predator(B)", REG_INSTALLPATH, value)

            If (done_bool = False) Then
                Throw New Exception("CRegistry.InstallPath(" & value & ") set failed")
            End If
        End Set
    End Property

    Friend Shared ReadOnly Property InstallationCode() As String
        Get
            ' Returns Nothing when the key or the value is absent.
            Return GetLocalMachineValue(REG_SECTION & "\Predator(B)", REG_INSTALLCODE)
        End Get
    End Property

    Friend Shared Sub NewInstallationCode()
        ' Each call stores a fresh lowercase GUID string, replacing any earlier code.
        Dim str_date As String = _
            LCase$(Guid.NewGuid.ToString)
        Dim bool_bool As Boolean = _
            SetLocalMachineValue(REG_SECTION & "\Predator(B)", REG_INSTALLCODE, str_date)

        If (bool_bool = False) Then
            Throw New Exception("CRegistry.NewInstallationCode() failed")
        End If
    End Sub

    Friend Overloads Shared Property RunDays() As String
        Get
            Return GetCurrentUserValue(REG_SECTION & "\Predator(B)", REG_RUNDAYS)
        End Get

        Set(ByVal value As String)
            ' The HKCU key is created first because set_reg_value never creates keys. Unlike
            ' InstallPath, a failed write is silently ignored.
            If (CreateCurrentUserKey(REG_SECTION & "\Predator(B)") = True) Then
                SetCurrentUserValue(REG_SECTION & "\Predator(B)", REG_RUNDAYS, value)
            End If
        End Set
    End Property

    Friend Shared Function GetLocalMachineValue(ByVal key_str As String, ByVal name_str As String) As String
        Return get_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str)
    End Function

    Friend Overloads Shared Function SetLocalMachineValue(ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        Return set_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str, value_str)
    End Function

    Friend Overloads Shared Function SetLocalMachineValue(ByVal key_str As String, ByVal name_str As String, ByVal value_int As Integer) As Boolean
        Return set_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str, value_int)
    End Function

    Friend Shared Function DeleteLocalMachineValue(ByVal key_str As String, ByVal name_str As String) As Boolean
        Return del_reg_value(RegistryTree.LOCAL_MACHINE, key_str, name_str)
    End Function

    Friend Shared Function CreateLocalMachineKey(ByVal key_str As String) As Boolean
        Return create_reg_key(RegistryTree.LOCAL_MACHINE, key_str)
    End Function

    Friend Shared Function CreateLocalMachineSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return create_reg_subkey(RegistryTree.LOCAL_MACHINE, parent_key_str, subkey_str)
    End Function

    Friend Shared Function DeleteLocalMachineSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return del_reg_subkey(RegistryTree.LOCAL_MACHINE, parent_key_str, subkey_str)
    End Function

    Friend Shared Function GetCurrentUserValue(ByVal key_str As String, ByVal name_str As String) As String
        Return get_reg_value(RegistryTree.CURRENT_USER, key_str, name_str)
    End Function

    Friend Overloads Shared Function SetCurrentUserValue(ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        Return set_reg_value(RegistryTree.CURRENT_USER, key_str, name_str, value_str)
    End Function

    Friend Overloads Shared Function SetCurrentUserValue(ByVal key_str As String, ByVal name_str As String, ByVal value_int As Integer) As Boolean
        Return set_reg_value(RegistryTree.CURRENT_USER, key_str, name_str, value_int)
    End Function

    Friend Shared Function DeleteCurrentUserValue(ByVal key_str As String, ByVal name_str As String) As Boolean
        Return del_reg_value(RegistryTree.CURRENT_USER, key_str, name_str)
    End Function

    Friend Shared Function CreateCurrentUserKey(ByVal key_str As String) As Boolean
        Return create_reg_key(RegistryTree.CURRENT_USER, key_str)

    End Function

    Friend Shared Function CreateCurrentUserSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return create_reg_subkey(RegistryTree.CURRENT_USER, parent_key_str, subkey_str)

    End Function

    Friend Shared Function DeleteCurrentUserSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return del_reg_subkey(RegistryTree.CURRENT_USER, parent_key_str, subkey_str)
    End Function

    Friend Shared Function GetUsersValue(ByVal key_str As String, ByVal name_str As String) As String
        Return get_reg_value(RegistryTree.USERS, key_str, name_str)
    End Function

    Friend Overloads Shared Function SetUsersValue(ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        Return set_reg_value(RegistryTree.USERS, key_str, name_str, value_str)
    End Function

    Friend Overloads Shared Function SetUsersValue(ByVal key_str As String, ByVal name_str As String, ByVal value_int As Integer) As Boolean
        Return set_reg_value(RegistryTree.USERS, key_str, name_str, value_int)
    End Function

    Friend Shared Function DeleteUsersValue(ByVal key_str As String, ByVal name_str As String) As Boolean
        Return del_reg_value(RegistryTree.USERS, key_str, name_str)
    End Function

    ''' <summary>
    ''' Builds a path relative to HKEY_USERS, e.g. SID "S-1-5-…" with "Software\X" gives
    ''' "S-1-5-…\Software\X". Returns Nothing when the name is empty or the SID cannot be resolved.
    ''' </summary>
    Friend Shared Function GetUsersSubkey(ByVal user_name_str As String, ByVal CurrentUser_subkey_str As String) As String
        Dim str_subkey As String = Nothing
        Dim str_sid As String = GetUserSID(user_name_str)

        If (str_sid IsNot Nothing) Then str_subkey = str_sid & "\" & CurrentUser_subkey_str
        Return str_subkey
    End Function

    Friend Shared Function CreateUsersKey(ByVal key_str As String) As Boolean
        Return create_reg_key(RegistryTree.USERS, key_str)
    End Function

    Friend Shared Function CreateUsersSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return create_reg_subkey(RegistryTree.USERS, parent_key_str, subkey_str)

    End Function

    Friend Shared Function DeleteUsersSubkey(ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Return del_reg_subkey(RegistryTree.USERS, parent_key_str, subkey_str)
    End Function

    Private Shared Function get_reg_value(ByVal root_int As RegistryTree, _
       ByVal key_str As String, ByVal name_str As String) As String
        Dim value_str As String = Nothing
        Dim key_class As Microsoft.Win32.RegistryKey

        ' Open the requested subkey.
        key_class = open_reg_subkey(root_int, key_str, False)

        ' Get the value.
        If (key_class Is Nothing = False) Then
            Try
                ' Get the value.
                value_str = key_class.GetValue(name_str)

            Catch e_obj As Exception
            End Try
            ' The handle is closed whether or not the read worked.
            key_class.Close()
        End If
        Return value_str
    End Function

    Friend Overloads Shared Function set_reg_value(ByVal root_int As RegistryTree, _
       ByVal key_str As String, ByVal name_str As String, ByVal value_str As String) As Boolean
        Dim done_bool As Boolean = False
        Dim key_class As Microsoft.Win32.RegistryKey

        ' Open the requested subkey.
        key_class = open_reg_subkey(root_int, key_str, True)

        If (key_class Is Nothing = False) Then
            Try
                ' Set the value.
                key_class.SetValue(name_str, value_str, Microsoft.Win32.RegistryValueKind.String)
                done_bool = True
            Catch e_obj As Exception
            End Try

            key_class.Close()
        End If
        Return done_bool
    End Function

    Friend Overloads Shared Function set_reg_value(ByVal root_int As RegistryTree, _
       ByVal key_str As String, ByVal name_str As String, ByVal value_int As Integer) As Boolean
        Dim done_bool As Boolean = False
        Dim key_class As Microsoft.Win32.RegistryKey

        ' Open the requested subkey.
        key_class = open_reg_subkey(root_int, key_str, True)

        If (key_class Is Nothing = False) Then
            Try
                ' Set the value.
                key_class.SetValue(name_str, value_int, Microsoft.Win32.RegistryValueKind.DWord)
                done_bool = True
            Catch e_obj As Exception
            End Try

            key_class.Close()
        End If
        Return done_bool
    End Function

    Private Shared Function del_reg_value(ByVal root_int As RegistryTree, _
       ByVal key_str As String, ByVal name_str As String) As Boolean
        Dim done_bool As Boolean = False
        Dim key_class As Microsoft.Win32.RegistryKey

        ' Open the requested subkey.
        key_class = open_reg_subkey(root_int, key_str, True)

        ' Delete the value.
        If (key_class Is Nothing = False) Then
            Try
                ' Delete the value.
                key_class.DeleteValue(name_str, False)
                done_bool = True
            Catch e_obj As Exception
            End Try

            key_class.Close()
        End If
        Return done_bool
    End Function

    Private Shared Function create_reg_key(ByVal root_int As RegistryTree, _
        ByVal key_str As String) As Boolean
        Dim done_bool As Boolean = True
        Dim key_class As Microsoft.Win32.RegistryKey

        ' An existing key returns True with no changes made.
        key_class = open_reg_subkey(root_int, key_str, False)
        If (key_class Is Nothing) Then
            ' Example "A\B\C": parent starts as "A", the loop creates "B" under "A", then "C"
            ' under "A\B". The first segment is never created, and the loop stops at the first
            ' failure, leaving earlier levels in place.
            Dim level_str() As String = Split(key_str, "\")

            If (UBound(level_str) >= 1) Then
                Dim i_int As Integer = 1
                Dim parent_str As String = level_str(0)


                While ((done_bool = True) And (i_int <= UBound(level_str)))
                    done_bool = create_reg_subkey(root_int, parent_str, level_str(i_int))
                    parent_str &= "\" & level_str(i_int)
                    i_int += 1
                End While
            Else
                ' A single-segment path that does not exist cannot be built here, so it returns
                ' False.
                done_bool = False
            End If
        Else
            key_class.Close()
        End If
        Return done_bool
    End Function

    Private Shared Function create_reg_subkey(ByVal root_int As RegistryTree, _
       ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        Dim done_bool As Boolean = True
        Dim key_class As Microsoft.Win32.RegistryKey

        ' A subkey that already exists counts as success.
        key_class = open_reg_subkey(root_int, parent_key_str & "\" & subkey_str, False)
        If key_class Is Nothing Then

            Dim parent_key_class As Microsoft.Win32.RegistryKey

            ' The parent must already exist and open writable; otherwise the result is False, with
            ' no recursive creation.
            parent_key_class = open_reg_subkey(root_int, parent_key_str, True)

            If (parent_key_class Is Nothing = False) Then

                Try
                    ' The new subkey's handle is not needed, so it is closed at once.
                    parent_key_class.CreateSubKey(subkey_str).Close()
                Catch e_obj As Exception
                    done_bool = False
                End Try

                parent_key_class.Close()
            Else
                done_bool = False
            End If
        Else
            key_class.Close()
        End If
        Return done_bool
    End Function

    Private Shared Function del_reg_subkey(ByVal root_int As RegistryTree, _
        ByVal parent_key_str As String, ByVal subkey_str As String) As Boolean
        ' Defaults to True, so a missing parent or an absent subkey counts as success.
        Dim done_bool As Boolean = True
        Dim key_class As Microsoft.Win32.RegistryKey

        ' Open the parent key.
        key_class = open_reg_subkey(root_int, parent_key_str, True)
        If (key_class Is Nothing = False) Then

            Dim subkey_class As Microsoft.Win32.RegistryKey

            ' Check if the subkey exists.
            subkey_class = key_class.OpenSubKey(subkey_str)
            If (subkey_class Is Nothing = False) Then
                subkey_class.Close()

                Try
                    ' Delete the key.
                    key_class.DeleteSubKey(subkey_str)
                Catch e_obj As Exception
                    done_bool = False
                End Try
            End If
            key_class.Close()
        End If
        Return done_bool
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing key, for an access error or for an unknown tree. A non-Nothing
    ''' handle must be closed by the caller.
    ''' </summary>
    Private Shared Function open_reg_subkey(ByVal root_int As RegistryTree, _
        ByVal key_str As String, ByVal write_bool As Boolean) As Microsoft.Win32.RegistryKey
        Dim key_class As Microsoft.Win32.RegistryKey = Nothing

        Try
            ' Get the root.
            Select Case (root_int)
                Case RegistryTree.LOCAL_MACHINE
                    key_class = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key_str, write_bool)

                Case RegistryTree.CURRENT_USER
                    key_class = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key_str, write_bool)

                Case RegistryTree.USERS
                    key_class = Microsoft.Win32.Registry.Users.OpenSubKey(key_str, write_bool)

                Case Else
                    Return Nothing
            End Select

        Catch e_obj As Exception
        End Try
        Return key_class
    End Function

    Private Shared Function GetUserSID(ByVal user_name_str As String) As String
        Dim str_sid As String = Nothing

        If (user_name_str IsNot Nothing AndAlso Len(user_name_str) > 0) Then
            Dim int_sid_len, int_dom_name_len, int_use As Integer
            Dim done_bool As Boolean
            Dim sid_ptr, ssid_ptr As IntPtr
            Dim dom_name_str As String
            Dim ptr As IntPtr

            ' Sizing call with no buffers: it is expected to fail but fills int_sid_len and
            ' int_dom_name_len with the sizes needed.
            LookupAccountName(Nothing, user_name_str, ptr, int_sid_len, Nothing, int_dom_name_len, int_use)
            sid_ptr = Marshal.AllocHGlobal(int_sid_len)
            ' A domain name buffer of the reported length for the second call.
            dom_name_str = Space(int_dom_name_len)
            done_bool = LookupAccountName(Nothing, user_name_str, sid_ptr, int_sid_len, dom_name_str, int_dom_name_len, int_use)

            If (done_bool AndAlso ConvertSidToStringSid(sid_ptr, ssid_ptr)) Then
                ' ConvertSidToStringSid allocates the text buffer; it is copied into a managed
                ' string and then freed.
                str_sid = Marshal.PtrToStringAuto(ssid_ptr)
                Marshal.FreeHGlobal(ssid_ptr)
            End If
            ' The SID buffer is freed whether or not the lookup and conversion succeeded.
            Marshal.FreeHGlobal(sid_ptr)
        End If
        Return str_sid
    End Function

End Class
