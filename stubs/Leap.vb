' Stand-in for the Leap Motion SDK (its v2 C# API, namespace Leap), which no registry here serves
' and which stands for a device. No device is attached here, so the controller reports frames
' with no fingers, as the real controller does then.
Namespace Leap

    Public Class Controller
        Public Function Frame() As Frame
            Return New Frame
        End Function
    End Class

    Public Class Frame
        Public ReadOnly Property Fingers As New FingerList
        ' The box above the device that tracked points are normalized in, in millimetres.
        Public ReadOnly Property InteractionBox As New InteractionBox With {.Center = New Vector(0, 200, 0), .Size = New Vector(200, 200, 200)}
    End Class

    Public Class FingerList
        Inherits System.Collections.Generic.List(Of Finger)

        ' The finger nearest the screen (the smallest z); with no finger, an empty Finger.
        Public ReadOnly Property Frontmost As Finger
            Get
                Dim nearest As Finger = Nothing
                For Each finger As Finger In Me
                    If (nearest Is Nothing OrElse finger.StabilizedTipPosition.z < nearest.StabilizedTipPosition.z) Then nearest = finger
                Next
                Return If(nearest, New Finger)
            End Get
        End Property
    End Class

    Public Class Pointable
        Public Enum Zone
            ZONENONE
            ZONETOUCHING
        End Enum

        Public Property StabilizedTipPosition As Vector
        Public Property TouchZone As Zone
    End Class

    Public Class Finger
        Inherits Pointable
    End Class

    Public Class InteractionBox
        Public Property Center As Vector
        ' Width, height and depth.
        Public Property Size As Vector

        ' The position within the box, each axis from 0 to 1, clamped at the box's sides.
        Public Function NormalizePoint(position As Vector) As Vector
            Return New Vector(Normalize(position.x, Center.x, Size.x), Normalize(position.y, Center.y, Size.y), Normalize(position.z, Center.z, Size.z))
        End Function

        Private Shared Function Normalize(value As Single, middle As Single, length As Single) As Single
            Return System.Math.Min(1, System.Math.Max(0, (value - middle) / length + 0.5F))
        End Function
    End Class

    Public Structure Vector
        Public x As Single
        Public y As Single
        Public z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.x = x
            Me.y = y
            Me.z = z
        End Sub
    End Structure

End Namespace
