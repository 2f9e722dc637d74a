' Provides a cross-process lock on a named system semaphore with a count of one. Lock creates or
' opens the semaphore with full access for authenticated users, so processes under different
' accounts share it, and waits up to the timeout given at construction. Unlock releases the
' semaphore and drops the handle.
Imports System.Threading
Imports System.Security.Principal
Imports System.Security.AccessControl

Friend Class CSemaphore

    Private mSemaphore_obj As Semaphore = Nothing
    Private mName_str As String = Nothing
    Private mTimeout_int As Integer = 0

    Private Shared Trace_obj As TraceSwitch = New TraceSwitch("CSemaphore", "CSemaphore")

    ''' <summary>
    ''' The default of -1 makes WaitOne wait with no time limit.
    ''' </summary>
    Friend Sub New(ByVal name_str As String, Optional ByVal timeout_int As Integer = -1)
        mName_str = name_str
        mTimeout_int = timeout_int
    End Sub

    Friend Function Lock() As Boolean
        Dim locked_bool As Boolean = False

        If (mSemaphore_obj Is Nothing) Then
            Dim created_bool As Boolean = False
            Dim sem_sec As SemaphoreSecurity = New SemaphoreSecurity()
            Dim sid As New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing)
            Dim ace As SemaphoreAccessRule = New SemaphoreAccessRule(sid, SemaphoreRights.FullControl, AccessControlType.Allow)

            sem_sec.AddAccessRule(ace)

            ' Initial and maximum count are both 1. If the name already exists, the existing
            ' semaphore is opened, so a holder in another process makes WaitOne block.
            mSemaphore_obj = New Semaphore(1, 1, mName_str, created_bool, sem_sec)

            Try
                locked_bool = mSemaphore_obj.WaitOne(mTimeout_int)
            Catch e_obj As Exception
            End Try

            ' On a timeout or failure the handle is closed and dropped, so the next Lock starts over.
            If (locked_bool = False) Then
                mSemaphore_obj.Close()
                mSemaphore_obj = Nothing
            End If
        Else
            ' A second Lock while held returns True without waiting again, and one Unlock frees
            ' it.
            locked_bool = True
        End If
        Return locked_bool
    End Function

    ''' <summary>
    ''' Does nothing unless a Lock succeeded. Release runs before Close so the count goes back for
    ''' other processes.
    ''' </summary>
    Friend Sub Unlock()
        If mSemaphore_obj IsNot Nothing Then
            mSemaphore_obj.Release()
            mSemaphore_obj.Close()
            mSemaphore_obj = Nothing
        End If
    End Sub

End Class
