' Stand-in for Microsoft.Expression.Encoder.Devices (Expression Encoder's list of capture
' devices), which no registry here serves. There are no capture devices here, so it lists two
' plainly named devices of the asked type.
Namespace Microsoft.Expression.Encoder.Devices

    Public Enum EncoderDeviceType
        Video
        Audio
    End Enum

    Public Class EncoderDevice
        Public Property Name As String
    End Class

    Public Module EncoderDevices
        Public Function FindDevices(deviceType As EncoderDeviceType) As System.Collections.ObjectModel.Collection(Of EncoderDevice)
            Dim devices As New System.Collections.ObjectModel.Collection(Of EncoderDevice)
            For number As Integer = 1 To 2
                devices.Add(New EncoderDevice With {.Name = deviceType.ToString() & " device " & number})
            Next
            Return devices
        End Function
    End Module

End Namespace
