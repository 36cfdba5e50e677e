' Lists the network connections reported by the native connection manager, one index at a time.
' EnsureConnMgrReady is checked first, and if it fails an empty list is returned instead of an
' error.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Diagnostics

Public Class ConnectionsEnumerator

    Public Shared Function GetAvailableConnections() As List(Of String)
        Dim res As New List(Of String)
        Dim connMgrReady As Boolean = False
        connMgrReady = EnsureConnMgrReady()
        If connMgrReady Then

            Dim i As Integer = 0
            ' Indices run upward from zero, and the first -1 result stops the loop, so three
            ' connections fill indices 0 to 2 and index 3 ends it.
            While True

                Dim sb As New StringBuilder(1024)
                Dim ret As Integer = NativeFuncs.enumerateconnections(i, sb)
                If ret = -1 Then Exit While
                res.Add(sb.ToString)
                i += 1
            End While
        End If

        Return res
    End Function

    Public Shared Function EnsureConnMgrReady() As Boolean
        Dim sb As New StringBuilder(1024)
        Dim ret As Integer = NativeFuncs.ensureconnmgrready(sb)
        If ret = -1 Then
            Trace.WriteLine("connection manager is not ready, continuing anyway. " & sb.ToString)
            Return False
        End If
        Return True
    End Function


End Class
