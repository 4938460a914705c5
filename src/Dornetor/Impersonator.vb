Imports System.Runtime.InteropServices

''' <summary>
''' Logs on with the Windows API (advapi32 LogonUser) and impersonates the user until disposed.
''' The API exists only on Windows; elsewhere the constructor fails with the platform's error.
''' </summary>
Public Class Impersonator
    Implements IDisposable

    Public Enum LogonType
        LOGON32_LOGON_INTERACTIVE = 2
        LOGON32_LOGON_NEW_CREDENTIALS = 9
    End Enum

    Private Const LOGON32_PROVIDER_DEFAULT As Integer = 0
    ''' <summary>
    ''' Holds the logon token. IntPtr.Zero means no token is held, and Dispose checks this before it
    ''' reverts or closes anything.
    ''' </summary>
    Private _token As IntPtr

    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function LogonUser(user As String, domain As String, password As String, logonType As Integer, logonProvider As Integer, ByRef token As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function ImpersonateLoggedOnUser(token As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function RevertToSelf() As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The impersonation applies to the calling thread and lasts until Dispose.
    ''' </summary>
    Public Sub New(user As String, domain As String, password As String, type As LogonType)
        ' OrElse skips impersonation when logon fails. If logon succeeds but impersonation fails,
        ' the token is still closed before the exception is thrown.
        If Not LogonUser(user, domain, password, type, LOGON32_PROVIDER_DEFAULT, _token) OrElse Not ImpersonateLoggedOnUser(_token) Then
            ' The error is read right after the failed call, before CloseHandle can overwrite the
            ' last Win32 error.
            Dim errorCode = Marshal.GetLastWin32Error()
            If _token <> IntPtr.Zero Then CloseHandle(_token)
            Throw New ComponentModel.Win32Exception(errorCode)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _token <> IntPtr.Zero Then
            ' The thread returns to its own identity before the token handle is closed.
            RevertToSelf()
            CloseHandle(_token)
            ' Clearing the token makes a second Dispose call do nothing.
            _token = IntPtr.Zero
        End If
    End Sub
End Class
