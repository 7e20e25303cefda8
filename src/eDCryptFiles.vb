' Opens an existing file for writing through the Win32 CreateFile call with write-through set, so
' writes are not held back in the system cache, and wraps the raw handle in a FileStream for the
' caller. The class tracks only the latest handle and its stream, and both opening again and
' Dispose close that stream before clearing the handle. Callers open with
' OpenFileForSecureOverwrite, write through the returned stream, which is Nothing if the open
' failed, and then call Dispose.
Imports System.IO
Imports System.Runtime.InteropServices

Friend Class eDCryptFiles
    Implements IDisposable

#Region "Declarations"
    ''' <summary>
    ''' Zero means nothing is open, and -1 marks a failed open.
    ''' </summary>
    Private _openHandle As IntPtr = IntPtr.Zero
    Private _openStream As FileStream

    ''' <summary>
    ''' These values are the Win32 bit values, passed to CreateFile unchanged.
    ''' </summary>
    Private Enum FileAccess
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000
    End Enum

    Private Enum CreationDisposition
        CREATE_NEW = 1
        CREATE_ALWAYS = 2
        OPEN_EXISTING = 3
        OPEN_ALWAYS = 4
        TRUNCATE_EXISTING = 5
    End Enum

    Private Enum FileShare
        FILE_SHARE_READ = &H1
        FILE_SHARE_WRITE = &H2
        FILE_SHARE_DELETE = &H4
    End Enum

    Private Enum FlagsAndAttributes
        FILE_FLAG_WRITE_THROUGH = &H80000000
        FILE_FLAG_OVERLAPPED = &H40000000
        FILE_FLAG_NO_BUFFERING = &H20000000
        FILE_FLAG_RANDOM_ACCESS = &H10000000
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
        FILE_FLAG_DELETE_ON_CLOSE = &H4000000
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
        FILE_FLAG_POSIX_SEMANTICS = &H1000000
        FILE_FLAG_OPEN_REPARSE_POINT = &H200000
        FILE_FLAG_OPEN_NO_RECALL = &H100000
    End Enum

    ''' <summary>
    ''' Compared with the handle after converting it to Integer.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Integer = -1

    ''' <summary>
    ''' Passing 0 for lpSecurityAttributes and hTemplateFile means no security attributes and no
    ''' template file.
    ''' </summary>
    Private Declare Function CreateFile Lib "Kernel32.dll" _
        (ByVal lpFileName As String,
        ByVal dwDesiredAccess As FileAccess,
        ByVal dwShareMode As FileShare,
        ByVal lpSecurityAttributes As Integer,
        ByVal dwCreationDisposition As CreationDisposition,
        ByVal dwFlagsAndAttributes As FlagsAndAttributes,
        ByVal hTemplateFile As Integer) As IntPtr

    Private Declare Function CloseHandle Lib "Kernel32.dll" _
        (ByVal hObject As IntPtr) As Integer
#End Region

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
        End If
        ' The handle is reset to Zero after closing, so a second Dispose, or one after a failed
        ' open, does nothing.
        If Not _openHandle.Equals(IntPtr.Zero) AndAlso Not CType(_openHandle, Integer) = INVALID_HANDLE_VALUE Then
            _openStream.Dispose()
            _openHandle = IntPtr.Zero
        End If
    End Sub

    Friend Function OpenFileForSecureOverwrite(ByVal path As String) As FileStream
        ' Only one handle is tracked, so any earlier handle is closed before the field is reused,
        ' through its stream, which first writes out what it holds.
        If Not _openHandle.Equals(IntPtr.Zero) AndAlso Not CType(_openHandle, Integer) = INVALID_HANDLE_VALUE Then
            _openStream.Dispose()
            _openHandle = IntPtr.Zero
        End If
        ' With OPEN_EXISTING a missing file is not created; the call fails and returns -1 instead.
        _openHandle = CreateFile(path, FileAccess.GENERIC_WRITE,
                                 FileShare.FILE_SHARE_READ Or FileShare.FILE_SHARE_WRITE, 0,
                                 CreationDisposition.OPEN_EXISTING,
                                 FlagsAndAttributes.FILE_FLAG_WRITE_THROUGH, 0)
        ' On failure the field keeps -1, which the checks before any later close treat as nothing
        ' to close.
        If CType(_openHandle, Integer) = INVALID_HANDLE_VALUE Then Return Nothing
        ' The stream owns the handle, so it is closed once, by whichever disposes the stream first.
        _openStream = New FileStream(_openHandle, System.IO.FileAccess.ReadWrite)
        Return _openStream
    End Function

End Class
