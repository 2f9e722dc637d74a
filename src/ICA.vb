''' <summary>
''' Holds two shared helper classes: CAppLog appends timestamped lines to a per-assembly log file in
''' the current user's temp folder, and Common gathers application constants and utility routines.
''' Common builds its data paths through ApplicationDataDir, which creates the data folder on first
''' use via CreatePublicDirectory, so that files written there later inherit a rule granting
''' authenticated users full control. CAppLog relies on Common.DateToIso8601 for its timestamps, and
''' that 19-character form is the only one Iso8601ToDate parses back. The remaining helpers (process
''' launch, hashing, version comparison, drive listing and text cleanup) are independent and share
''' no state.
''' </summary>
Public Class CAppLog

    Private Shared Trace_obj As New TraceSwitch("CAppLog", "CAppLog")


    ''' <summary>
    ''' Writes one entry with the source and text separated by a tab, so timestamp, source and text
    ''' form three tab-delimited columns on one line, unless the text itself contains line breaks.
    ''' </summary>
    Friend Shared Sub LogMessage( _
        ByVal source_str As String, _
        ByVal text_str As String)

        write_line(source_str & vbTab & text_str)

    End Sub


    ''' <summary>
    ''' Only the first line of the entry carries the timestamp; the stack trace follows after a CRLF
    ''' on its own lines, so a reader splitting the log by line sees it as untimestamped
    ''' continuation lines.
    ''' </summary>
    Friend Shared Sub LogException(ByVal ex_obj As System.Exception)

        write_line(ex_obj.GetType.FullName & ": " & ex_obj.Message & vbCrLf & ex_obj.StackTrace)

    End Sub


    ''' <summary>
    ''' Opens the file anew for every line and closes it through Using, so each entry is written out
    ''' before returning and no handle stays open between calls. Any exception, such as an
    ''' unwritable temp folder, is swallowed, so a logging call does not raise an error to its
    ''' caller.
    ''' </summary>
    Private Shared Sub write_line(ByVal line_str As String)

        Try
            ' The name is built from the assembly name, so each executable using this code keeps
            ' its own log; an assembly named X writes X.capplog.txt in the temp folder.
            Dim path_str As String = My.Computer.FileSystem.SpecialDirectories.Temp & _
              "\" & My.Application.Info.AssemblyName & ".capplog.txt"

            Dim sw As System.IO.StreamWriter
            If Not System.IO.File.Exists(path_str) Then
                sw = System.IO.File.CreateText(path_str)
            Else
                sw = System.IO.File.AppendText(path_str)
            End If

            Using sw
                sw.WriteLine(Common.DateToIso8601(Now) & vbTab & line_str)
            End Using

        Catch ex As Exception

        End Try

    End Sub

End Class


Class Common


    Friend Const Beta As Boolean = True

    Friend Const APP_NAME As String = "PREDATOR(B)"
    Friend Const APP_NAME_CASED As String = "Predator(B)"
    Friend Const KEYFILE As String = APP_NAME_CASED & ".ctl"
    Friend Const REG_KEY_APPNAME As String = APP_NAME_CASED
    Friend Const GUI_SEMAPHORE_NAME As String = "PredatorGUI"
    Friend Const ADMIN_SEMAPHORE_NAME As String = "PredatorAdmin"
    Friend Const INIT_SEMAPHORE_NAME As String = "PredatorInit"
    Friend Const SERVICE_NAME As String = "PredatorACE"
    Friend Const GUI_PIPE As String = "PredatorGuiPipe"

    Friend Const MAX_PASSWORD_LENGTH As Integer = 32
    Friend Const MAX_KEYS_FREE_EDITION As Integer = 2

    Friend Const ENCRYPTED_KEY As Boolean = True
    Friend Const ENCRYPTED_KEYRING As Boolean = True
    Friend Const ENCRYPTED_SETTINGS As Boolean = True

    Friend Const KEY_ENCRYPTION_KEY As String = "R{yU!G0q8qy^F1I^PFL4xWO]+9&%3>/5P^:(185!n9Wd10bQB.[Tl!%dt&}pfN`+"
    Friend Const KEYRING_ENCRYPTION_KEY As String = "'708q+0585\r0@teD4ORX?;eeM.o]r16weTs3`:wwi5801l]b@y#AB00;M01373."
    Friend Const SETTINGS_ENCRYPTION_KEY As String = "PV\WCfj[f4oJ£So15RkkFDg~>e|592r@vu5za7aUq`Rctr\]S5Sdp65U£>g87km:"
    Friend Const LICENSE_ENCRYPTION_KEY As String = "4CZB6]Oy|?mjVP!\z>[5k§zwQ}1i9S.c{k@,8iuG9lH0WQ+%Rmk69AcTa598C$e5"

    Private Shared Trace_obj As New TraceSwitch("Common", "Common")
    ''' <summary>
    ''' Nothing for a DateTime is the default value, midnight of 0001-01-01, which is also what
    ''' Iso8601ToDate returns for empty or unparsable input, so a parsed date can be compared
    ''' against this constant.
    ''' </summary>
    Friend Const NULL_DATE As DateTime = Nothing


    Friend Shared ReadOnly Property APP_VERSION() As String

        Get

            With My.Application.Info.Version
                Return .Major & "." & .Minor & "." & .Build & "." & .Revision
            End With

        End Get

    End Property


    Friend Shared ReadOnly Property AppProgramDir() As String

        Get
            Return SOLUTION_PATH
        End Get

    End Property


    ''' <summary>
    ''' The file name is fixed; the optional assembly name only selects which application's data
    ''' folder ApplicationDataDir resolves.
    ''' </summary>
    Friend Shared ReadOnly Property SettingsPath( _
        Optional ByVal AssemblyName_str As String = Nothing _
        ) As String

        Get

            Dim filename_str As String = Nothing

            ' on charge les mêmes settings dans toutes les versions (valides pour tous)
            filename_str = "settings(B).bin"

            Return ApplicationDataDir(AssemblyName_str) & "\" & filename_str

        End Get

    End Property


    Friend Shared ReadOnly Property KeyRingPath( _
        Optional ByVal AssemblyName_str As String = Nothing _
        ) As String

        Get

            Dim filename_str As String = Nothing

            ' on charge le même keyring dans toutes les versions (valide pour toutes)
            filename_str = "keyring(B).bin"

            Return ApplicationDataDir(AssemblyName_str) & "\" & filename_str

        End Get

    End Property


    ''' <summary>
    ''' Unlike the settings and keyring paths, this always resolves to the running application's own
    ''' data folder.
    ''' </summary>
    Friend Shared ReadOnly Property LicensePath() As String

        Get

            Return ApplicationDataDir() & "\license.hex"

        End Get

    End Property


    ''' <summary>
    ''' Starts from the all-users application data path and climbs with GetDirectoryName, which
    ''' drops one trailing segment per call. With a base of R\A\B\C, no argument gives R\A\B\data,
    ''' while an argument N drops two segments and gives R\A\N\data, a sibling folder named after
    ''' that assembly. A missing folder is created, so reading this property has that side effect;
    ''' if creation fails the path is still returned.
    ''' </summary>
    Friend Shared ReadOnly Property ApplicationDataDir( _
        Optional ByVal AssemblyName_str As String = Nothing _
        ) As String

        Get

            Dim path_str As String

            path_str = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
            If AssemblyName_str Is Nothing Then
                path_str = System.IO.Path.GetDirectoryName(path_str)
            Else
                path_str = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(path_str))
                path_str &= "\" & AssemblyName_str
            End If
            path_str &= "\data"
            If Not My.Computer.FileSystem.DirectoryExists(path_str) Then
                CreatePublicDirectory(path_str)
            End If

            Return path_str

        End Get

    End Property


    ''' <summary>
    ''' Points at the admin executable expected beside the running assembly; whether the file exists
    ''' is not checked.
    ''' </summary>
    Friend Shared ReadOnly Property PredatorAdminPath() As String

        Get

            Dim path_str As String = SOLUTION_PATH
            path_str &= "\" & "PredatorAdmin.exe"

            Return path_str

        End Get

    End Property


    ''' <summary>
    ''' Returns a VB Collection of single drive letters, such as "E", for drives whose type is
    ''' removable and that report ready; IsReady is evaluated second, so non-removable drives are
    ''' not queried for readiness.
    ''' </summary>
    Friend Shared ReadOnly Property RemovableDrives( _
        ByVal scan_floppies_bool As Boolean _
        ) As Collection

        Get

            Dim coll As New Collection

            Dim done_bool As Boolean = False
            Dim drive_obj As System.IO.DriveInfo
            Dim driveinfo_arr() As System.IO.DriveInfo = Nothing
            Dim drive_name_str As String

            If scan_floppies_bool Then

                ' en cas de lecteur de diquettes:
                '  impossible de le tester; peut être mauvaise initialisation de la 
                '  lettre d'unité de démarrage de mon interface WMI. Donc no souci.

                driveinfo_arr = System.IO.DriveInfo.GetDrives

            Else

                ' Without floppy scanning only C to Z are probed, so A and B are not touched; a
                ' letter whose lookup raises an error leaves Nothing in its slot, which the loop
                ' below skips.
                Dim letters_str As String = "CDEFGHIJKLMNOPQRSTUVWXYZ"
                ReDim driveinfo_arr(Len(letters_str) - 1)
                For cpt_int As Integer = 1 To Len(letters_str)
                    drive_name_str = Mid(letters_str, cpt_int, 1) & ":\"
                    Try
                        driveinfo_arr(cpt_int - 1) = My.Computer.FileSystem.GetDriveInfo(drive_name_str)
                    Catch ex As Exception
                        driveinfo_arr(cpt_int - 1) = Nothing
                    End Try
                Next

            End If

            For Each drive_obj In driveinfo_arr

                If drive_obj IsNot Nothing Then

                    If (System.IO.DriveType.Removable = drive_obj.DriveType Or done_bool) AndAlso _
                      drive_obj.IsReady Then

                        drive_name_str = Mid(drive_obj.Name, 1, 1)
                        coll.Add(drive_name_str)

                    End If

                End If

            Next

            Return coll

        End Get

    End Property


    ''' <summary>
    ''' Creates the folder, including missing parents, and adds an allow rule giving authenticated
    ''' users full control. ObjectInherit with InheritOnly means the rule does not apply to the
    ''' folder itself but is inherited by files created inside it afterwards. Returns True only when
    ''' creation and the ACL update both succeed; any exception yields False, possibly with the
    ''' folder already created.
    ''' </summary>
    Friend Shared Function CreatePublicDirectory(ByVal path_str As String) As Boolean

        Dim done_bool As Boolean = False

        Try

            System.IO.Directory.CreateDirectory(path_str)

            Dim dirinfo_obj As New System.IO.DirectoryInfo(path_str)
            Dim dirsecurity_obj As System.Security.AccessControl.DirectorySecurity = dirinfo_obj.GetAccessControl

            Dim sid_obj As New Security.Principal.SecurityIdentifier(Security.Principal.WellKnownSidType.AuthenticatedUserSid, Nothing)

            Dim rule_obj As New System.Security.AccessControl.FileSystemAccessRule( _
                sid_obj, _
                System.Security.AccessControl.FileSystemRights.FullControl, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow)

            dirsecurity_obj.AddAccessRule(rule_obj)
            dirinfo_obj.SetAccessControl(dirsecurity_obj)

            done_bool = True

        Catch ex As Exception

        End Try

        Return done_bool

    End Function


    ''' <summary>
    ''' When waitforexit_int is positive it waits that many seconds, so 5 waits up to 5000 ms, and
    ''' the result is False if the process is still running at the timeout. With zero or a negative
    ''' value it returns True once the start call returns. Any exception, such as a missing file,
    ''' gives False, and disposing the handle in Finally releases it without stopping the process.
    ''' </summary>
    Friend Shared Function Exec( _
        ByVal path_str As String, _
        Optional ByVal parameters_str As String = Nothing, _
        Optional ByVal waitforexit_int As Integer = 0 _
        ) As Boolean

        Dim done_bool As Boolean = False
        Dim process_obj As Process = Nothing

        Try

            If parameters_str Is Nothing Then
                process_obj = Process.Start(path_str)
            Else
                process_obj = Process.Start(path_str, parameters_str)
            End If

            If waitforexit_int > 0 Then
                done_bool = process_obj.WaitForExit(waitforexit_int * 1000)
            Else
                done_bool = True
            End If

        Catch ex As Exception

        Finally
            If process_obj IsNot Nothing Then process_obj.Dispose()
        End Try

        Return done_bool

    End Function


    ''' <summary>
    ''' Returns the 32-character lowercase hex MD5 of the string, or an empty string for Nothing or
    ''' empty input. The bytes come from Encoding.Default, the system ANSI code page, so strings
    ''' with non-ASCII characters can hash differently on machines using different code pages.
    ''' </summary>
    Friend Shared Function GetMd5Hash(ByVal input As String) As String

        Dim md5Hash As String = ""

        If input IsNot Nothing Then
            If Len(input) > 0 Then

                ' Créer une instance de la classe MD5.
                Dim md5 As System.Security.Cryptography.MD5 = _
                    System.Security.Cryptography.MD5.Create()

                ' Compute the hash of the given string
                Dim bytes() As Byte = md5.ComputeHash(System.Text.Encoding.Default.GetBytes(input))


                ' Create a new Stringbuilder.
                Dim sb As New Text.StringBuilder()

                ' Loop through each byte of the hashed data and format each one as a
                ' hexadecimal string.
                Dim i As Integer
                For i = 0 To bytes.Length - 1
                    sb.Append(bytes(i).ToString("x2"))
                Next i

                ' Return the hexadecimal string.
                md5Hash = sb.ToString()

            End If
        End If

        Return md5Hash

    End Function


    ''' <summary>
    ''' Compares dotted versions part by part, numerically through Val. A null or empty version
    ''' sorts before any non-empty one, and two empty ones are equal. The shorter array is padded
    ''' with Nothing entries, which Val reads as 0, so "1.2" equals "1.2.0". Because parts are
    ''' numbers, "1.10" against "1.9" compares 10 with 9 and returns 1, and Val keeps only a leading
    ''' number, so "3b" counts as 3.
    ''' </summary>
    Friend Shared Function CompareVersions(ByVal verA_str As String, ByVal verB_str As String) As Integer

        ' retourne: -1 si A < B, 0 si A = B, 1 si A > B

        Dim compar_int As Integer = Nothing
        Dim cpt_int As Integer
        Dim verA_arr() As String
        Dim verB_arr() As String

        If (verA_str Is Nothing OrElse Len(verA_str) = 0) AndAlso (verB_str Is Nothing OrElse Len(verB_str) = 0) Then Return 0

        If verA_str Is Nothing OrElse Len(verA_str) = 0 Then
            Return -1

        ElseIf verB_str Is Nothing OrElse Len(verB_str) = 0 Then
            Return 1

        Else

            cpt_int = 0

            verA_arr = Split(verA_str, ".")
            verB_arr = Split(verB_str, ".")

            If UBound(verA_arr) <> UBound(verB_arr) Then
                Dim max_int As Integer = IIf(UBound(verA_arr) > UBound(verB_arr), UBound(verA_arr), UBound(verB_arr))
                ReDim Preserve verA_arr(max_int)
                ReDim Preserve verB_arr(max_int)
            End If

            Dim count_int As Integer = UBound(verA_arr)
            If count_int > 2 And 0 Then count_int = 2 ' on ne compare que les 3 premiers éléments

            ' Stops at the first differing part; when every part matches, compar_int keeps its
            ' initial value of 0.
            Do Until compar_int <> 0 Or cpt_int > count_int

                If Val(verA_arr(cpt_int)) < Val(verB_arr(cpt_int)) Then
                    compar_int = -1
                ElseIf Val(verA_arr(cpt_int)) > Val(verB_arr(cpt_int)) Then
                    compar_int = 1
                Else
                    cpt_int += 1
                End If

            Loop

            Return compar_int

        End If

    End Function


    ''' <summary>
    ''' The T in the pattern is not a format specifier and is copied literally; the result is local
    ''' time without offset or fractions, always 19 characters long.
    ''' </summary>
    Friend Shared Function DateToIso8601(ByVal vb_date As DateTime) As String

        Return Format(vb_date, "yyyy-MM-ddTHH:mm:ss")

    End Function


    ''' <summary>
    ''' Accepts only the 19-character form DateToIso8601 produces; any other length, empty or
    ''' Nothing input, or a Parse failure returns the default date, equal to NULL_DATE.
    ''' </summary>
    Friend Shared Function Iso8601ToDate(ByVal date_iso_str As String) As DateTime

        Dim date_vb As New Date

        If Len(date_iso_str) > 0 Then
            If Len(date_iso_str) = 19 Then
                Try
                    date_vb = Date.Parse(date_iso_str)
                Catch ex As Exception
                    date_vb = New Date
                End Try
            Else
                date_vb = New Date
            End If
        End If

        Return date_vb

    End Function


    ''' <summary>
    ''' Trims spaces, then scans from the end for any character below code 32. On a hit every
    ''' occurrence of that character is removed with Replace and the scan restarts at the new end.
    ''' For "a " &amp; vbTab &amp; "b" &amp; vbCr, the CR is found and removed first, then the tab,
    ''' giving "a b". The final Trim removes spaces that became outer only after removal, so "x "
    ''' &amp; vbCr becomes "x".
    ''' </summary>
    Friend Shared Function RemoveCtrlChars(ByVal text_str As String) As String

        Dim char_str As String
        Dim cpt_int As Integer

        RemoveCtrlChars = Trim(text_str)
        cpt_int = Len(RemoveCtrlChars)
        Do While cpt_int > 0
            char_str = Mid(RemoveCtrlChars, cpt_int, 1)
            If AscW(char_str) < 32 Then
                RemoveCtrlChars = Replace(RemoveCtrlChars, char_str, "")
                cpt_int = Len(RemoveCtrlChars)
            Else
                cpt_int -= 1
            End If
        Loop
        RemoveCtrlChars = Trim(RemoveCtrlChars)

    End Function


    ''' <summary>
    ''' The directory of the running assembly; AppProgramDir and the admin executable path both
    ''' build on it.
    ''' </summary>
    Private Shared ReadOnly Property SOLUTION_PATH() As String

        Get

            Return My.Application.Info.DirectoryPath

        End Get

    End Property

End Class
