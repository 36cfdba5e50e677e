' Declares native entry points: connection-manager calls in a native library that write text into
' caller-supplied StringBuilder buffers, and the Windows CE shell call for special folder paths.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Public Class NativeFuncs
#Region "Connectivity stuff"
    <DllImport("GLib")> _
    Public Shared Function ensureconnmgrready(ByVal pErrorString As StringBuilder) As Integer
    End Function

    <DllImport("GLib")> _
    Public Shared Function enumerateconnections(ByVal pIndex As Integer, ByVal pDestinationInfo As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Like the other connectivity calls, it gives its outcome as an Integer and fills pErrorString
    ''' with text.
    ''' </summary>
    <DllImport("GLib")> _
    Public Shared Function ensureconnected(ByVal pErrorString As StringBuilder, ByVal pHostName As String, ByVal pUseSpecific As Boolean, ByVal pSpecificNetwork As Integer) As Integer
    End Function
#End Region

#Region "Desktop"
    ''' <summary>
    ''' Values passed as nFolder to SHGetSpecialFolderPath, choosing which shell folder's path is
    ''' written into lpszPath.
    ''' </summary>
    Public Enum CSIDL
        CSIDL_DESKTOP = &H0
        CSIDL_PROGRAMS = &H2
        CSIDL_PERSONAL = &H5
        CSIDL_FAVORITES_GRYPHON = &H6
        CSIDL_STARTUP = &H7
        CSIDL_APPDATA = &H1A
    End Enum

    'Declaration for Windows CE
    Public Declare Function SHGetSpecialFolderPath Lib "coredll.dll" (ByVal hwndOwner As IntPtr, ByVal lpszPath As System.Text.StringBuilder, ByVal nFolder As CSIDL, ByVal fCreate As Boolean) As Boolean

#End Region

End Class
