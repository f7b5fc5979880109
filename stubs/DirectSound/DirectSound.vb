' Device stand-in for Managed DirectX (Microsoft.DirectX.DirectSound), which can't be had here:
' the sound devices are devices. Each list holds the generic primary driver and one named device
' with a fixed GUID, so the Properties dialog has a device to offer. Only the members RMS WINMOR
' calls are here.

Namespace Microsoft.DirectX.DirectSound

    Public Structure DeviceInformation
        Public Description As String
        Public DriverGuid As Guid
    End Structure

    Public Class DevicesCollection
        Implements IEnumerable

        Protected arrDevices As DeviceInformation() = {
            New DeviceInformation With {.Description = "Primary Sound Driver", .DriverGuid = Guid.Empty},
            New DeviceInformation With {.Description = "Stand-in Speakers", .DriverGuid = New Guid("5d1c7f1e-3a4b-4c2d-9e8f-00000000a7b1")}}

        Public Sub Reset()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return arrDevices.GetEnumerator()
        End Function
    End Class

    Public Class CaptureDevicesCollection
        Inherits DevicesCollection

        Public Sub New()
            arrDevices = {
                New DeviceInformation With {.Description = "Primary Sound Capture Driver", .DriverGuid = Guid.Empty},
                New DeviceInformation With {.Description = "Stand-in Microphone", .DriverGuid = New Guid("5d1c7f1e-3a4b-4c2d-9e8f-00000000c4d2")}}
        End Sub
    End Class

End Namespace
