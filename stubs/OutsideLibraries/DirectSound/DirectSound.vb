' Stand-in for the Microsoft.DirectX.DirectSound device lists (a Windows sound driver API, not served
' by any registry). The lists hold the machine's ALSA PCM devices from /proc/asound/pcm (playback or
' capture), or none where that file is missing. DriverGuid ends in the card and device numbers.
Imports System.Collections
Imports System.IO

Namespace Microsoft.DirectX.DirectSound

    Public Structure DeviceInformation
        Public DriverGuid As Guid
        Public Description As String
    End Structure

    Public Class DevicesCollection
        Implements IEnumerable

        Private ReadOnly lstDevices As New List(Of DeviceInformation)

        Public Sub New()
            Me.New("playback")
        End Sub

        Protected Sub New(strKind As String)
            ' Lines read "00-01: name : description : playback 1 : capture 1".
            If Not File.Exists("/proc/asound/pcm") Then Exit Sub
            For Each strLine As String In File.ReadAllLines("/proc/asound/pcm")
                Dim arrParts() As String = strLine.Split(":"c)
                If arrParts.Length < 3 OrElse Not strLine.Contains(strKind) Then Continue For
                Dim arrNumbers() As String = arrParts(0).Trim.Split("-"c)
                Dim bytTail() As Byte = {0, 0, 0, 0, 0, 0, CByte(Val(arrNumbers(0))), CByte(Val(arrNumbers(1)))}
                Dim objDevice As New DeviceInformation()
                objDevice.DriverGuid = New Guid(0, 0, 0, bytTail)
                objDevice.Description = arrParts(1).Trim & " (" & arrParts(2).Trim & ")"
                lstDevices.Add(objDevice)
            Next
        End Sub

        ' The list is read once when created; Reset only restarts enumeration, which For Each does anyway.
        Public Sub Reset()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return lstDevices.GetEnumerator()
        End Function
    End Class

    Public Class CaptureDevicesCollection
        Inherits DevicesCollection
        Public Sub New()
            MyBase.New("capture")
        End Sub
    End Class

End Namespace
