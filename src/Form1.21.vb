' Declares two device-broadcast layouts: a common header, and a device-interface form that keeps
' the same three leading fields and adds a class GUID and a name.
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Dsp
Imports NAudio.Midi

Partial Public Class Form1
    Inherits Form

    Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As UInteger
        Public dbcc_devicetype As UInteger
        Public dbcc_reserved As UInteger
        Public dbcc_classguid As Guid
        ''' <summary>
        ''' This is a single 16-bit slot, so only the name's first character fits in the structure
        ''' itself.
        ''' </summary>
        Public dbcc_name As Short
    End Structure

    Private Structure DEV_BROADCAST_HDR
        Public dbch_size As UInteger
        Public dbch_devicetype As UInteger
        Public dbch_reserved As UInteger
    End Structure

End Class
