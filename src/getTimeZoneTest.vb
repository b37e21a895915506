' Declares the Win32 time-zone structures and the kernel32 GetTimeZoneInformation import, which
' fills a TIME_ZONE_INFORMATION passed by reference with the current zone's biases, names and
' change dates.
Imports System.Runtime.InteropServices
Module getTimeZoneTest


    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure TIME_ZONE_INFORMATION
        <MarshalAs(UnmanagedType.I4)> _
        Public Bias As Integer
        ''' <summary>
        ''' ByValTStr with SizeConst 32 embeds each name as a fixed 32-character buffer, matching
        ''' the native layout under the Unicode charset.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public StandardName As String
        Public StandardDate As SYSTEMTIME
        <MarshalAs(UnmanagedType.I4)> _
        Public StandardBias As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public DaylightName As String
        Public DaylightDate As SYSTEMTIME
        <MarshalAs(UnmanagedType.I4)> _
        Public DaylightBias As Integer
    End Structure

    Public Structure SYSTEMTIME
        Public wYear As UInt16
        Public wMonth As UInt16
        Public wDayOfWeek As UInt16
        Public wDay As UInt16
        Public wHour As UInt16
        Public wMinute As UInt16
        Public wSecond As UInt16
        Public wMilliseconds As UInt16
    End Structure

    Public Declare Auto Function GetTimeZoneInformation Lib "kernel32.dll" _
        (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As UInt32
End Module
