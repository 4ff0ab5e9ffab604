' Stand-in for the MediaInfo library's .NET wrapper, which no registry serves: the members that
' mediainfotools calls, handed on to Debian's libmediainfo0v5 (libmediainfo.so.0) through its char
' entry points, since wchar_t is 4 bytes on Linux.
Imports System.Runtime.InteropServices

Public Enum StreamKind
    General
    Visual
    Audio
    Text
    Other
    Image
    Menu
End Enum

Public Class MediaInfo
    Private Declare Function MediaInfoA_New Lib "libmediainfo.so.0" () As IntPtr
    Private Declare Ansi Function MediaInfoA_Open Lib "libmediainfo.so.0" (ByVal Handle As IntPtr, ByVal FileName As String) As IntPtr
    Private Declare Sub MediaInfoA_Close Lib "libmediainfo.so.0" (ByVal Handle As IntPtr)
    Private Declare Function MediaInfoA_Inform Lib "libmediainfo.so.0" (ByVal Handle As IntPtr, ByVal Reserved As IntPtr) As IntPtr
    Private Declare Ansi Function MediaInfoA_Get Lib "libmediainfo.so.0" (ByVal Handle As IntPtr, ByVal StreamKind As Integer, ByVal StreamNumber As IntPtr, ByVal Parameter As String, ByVal KindOfInfo As Integer, ByVal KindOfSearch As Integer) As IntPtr
    Private Declare Ansi Function MediaInfoA_Option Lib "libmediainfo.so.0" (ByVal Handle As IntPtr, ByVal OptionName As String, ByVal Value As String) As IntPtr
    Private Declare Function MediaInfoA_Count_Get Lib "libmediainfo.so.0" (ByVal Handle As IntPtr, ByVal StreamKind As Integer, ByVal StreamNumber As IntPtr) As IntPtr

    Private Handle As IntPtr

    ''' <summary>
    ''' Asks for UTF-8 text, CR LF line ends and the legacy field values ("AC3", "MPEG-1 Audio
    ''' layer 3") that the Windows library gave and mediainfotools matches.
    ''' </summary>
    Public Sub New()
        Handle = MediaInfoA_New()
        MediaInfoA_Option(Handle, "CharSet", "UTF-8")
        MediaInfoA_Option(Handle, "LineSeparator", vbCrLf)
        MediaInfoA_Option(Handle, "Legacy", "1")
    End Sub

    Public Function Option_(ByVal OptionName As String, ByVal Value As String) As String
        Return Marshal.PtrToStringAnsi(MediaInfoA_Option(Handle, OptionName, Value))
    End Function

    Public Function Open(ByVal FileName As String) As IntPtr
        Return MediaInfoA_Open(Handle, FileName)
    End Function

    ''' <summary>
    ''' UInteger.MaxValue asks for the number of streams of the kind, which the library wants as
    ''' (size_t)-1.
    ''' </summary>
    Public Function Count_Get(ByVal StreamKind As StreamKind, ByVal StreamNumber As UInteger) As Integer
        Return MediaInfoA_Count_Get(Handle, StreamKind, If(StreamNumber = UInteger.MaxValue, New IntPtr(-1), New IntPtr(StreamNumber))).ToInt32()
    End Function

    Public Function Get_(ByVal StreamKind As StreamKind, ByVal StreamNumber As Integer, ByVal Parameter As String, ByVal KindOfInfo As InfoKind, ByVal KindOfSearch As InfoKind) As String
        Return Marshal.PtrToStringAnsi(MediaInfoA_Get(Handle, StreamKind, New IntPtr(StreamNumber), Parameter, KindOfInfo, KindOfSearch))
    End Function

    Public Function Inform() As String
        Return Marshal.PtrToStringAnsi(MediaInfoA_Inform(Handle, IntPtr.Zero))
    End Function

    Public Sub Close()
        MediaInfoA_Close(Handle)
    End Sub
End Class
