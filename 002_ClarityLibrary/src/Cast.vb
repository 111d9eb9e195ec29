' Reinterprets the raw 32-bit patterns of Single arrays as Integer arrays and back, without any
' numeric conversion. Both functions copy the first n elements into one shared unmanaged buffer
' and read them out again as the other type. Because the buffer is shared, each call holds
' bufferLock for the whole copy.
Option Explicit On
Option Strict On 

Imports System
Imports System.Net.Sockets
Imports System.IO.Ports
''' handy method to convert between ints and singles

Public Class Cast

    ''' <summary>
    ''' Unmanaged scratch block shared by both conversions, and its size in bytes; it starts
    ''' unallocated, only ever grows, and is kept for reuse.
    ''' </summary>
    Private Shared bufferPtr As IntPtr
    Private Shared bufferSize As Integer
    ''' <summary>
    ''' Held while a call uses the buffer, so calls on other threads wait their turn.
    ''' </summary>
    Private Shared ReadOnly bufferLock As New Object

    ''' <summary>
    ''' Allocates on first use, or frees and reallocates when a request is larger than the current
    ''' block, so later smaller requests reuse it.
    ''' </summary>
    Private Shared Sub EnsureBuffer(ByVal cb As Integer)
        If (bufferPtr = IntPtr.Zero) Or (bufferSize < cb) Then
            If bufferPtr <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.FreeHGlobal(bufferPtr)
            End If
            bufferPtr = Runtime.InteropServices.Marshal.AllocHGlobal(cb)
            bufferSize = cb
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when n is zero or negative, or when the array has fewer than n elements;
    ''' AndAlso skips the bound check when n is not positive. For example, 1.0 comes back as
    ''' 1065353216 (&amp;H3F800000), its IEEE 754 bit pattern.
    ''' </summary>
    Public Shared Function ToInt(ByVal a() As Single, ByVal n As Integer) As Integer()
        If n > 0 AndAlso a.GetUpperBound(0) >= n - 1 Then
            SyncLock bufferLock
                EnsureBuffer(Runtime.InteropServices.Marshal.SizeOf(System.Type.GetType("System.Single")) * n)
                Dim b(n - 1) As Integer
                Runtime.InteropServices.Marshal.Copy(a, 0, bufferPtr, n)
                Runtime.InteropServices.Marshal.Copy(bufferPtr, b, 0, n)
                Return b
            End SyncLock
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Inverse of ToInt with the same guards, so passing 1065353216 here gives back 1.0.
    ''' </summary>
    Public Shared Function ToSingle(ByVal a() As Integer, ByVal n As Integer) As Single()
        If n > 0 AndAlso a.GetUpperBound(0) >= n - 1 Then
            SyncLock bufferLock
                EnsureBuffer(Runtime.InteropServices.Marshal.SizeOf(System.Type.GetType("System.Int32")) * n)
                Dim b(n - 1) As Single
                Runtime.InteropServices.Marshal.Copy(a, 0, bufferPtr, n)
                Runtime.InteropServices.Marshal.Copy(bufferPtr, b, 0, n)
                Return b
            End SyncLock
        Else
            Return Nothing
        End If
    End Function

End Class
