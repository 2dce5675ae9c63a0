Imports System.Numerics

''' <summary>
''' 2D transformation: translation + rotation
''' </summary>
Public Structure Transform2D
    Public Translation As Vec2        ' Position offset
    Public RotationDegrees As Single  ' Rotation angle in degrees

    Public Sub New(tx As Single, ty As Single, Optional rotDeg As Single = 0)
        Translation = New Vec2(tx, ty)
        RotationDegrees = rotDeg
    End Sub

    ''' <summary>
    ''' Transform a point from world space to local space
    ''' </summary>
    Public Function ToLocal(p As Vec2) As Vec2
        ' Reverse order: translate then rotate (inverse)
        Dim translated = p - Translation
        If Math.Abs(RotationDegrees) > 0.0001F Then
            ' Rotate by negative angle (inverse rotation)
            Dim rad = -RotationDegrees * Math.PI / 180.0
            Dim cos = CSng(Math.Cos(rad))
            Dim sin = CSng(Math.Sin(rad))
            Dim x = translated.X * cos - translated.Y * sin
            Dim y = translated.X * sin + translated.Y * cos
            Return New Vec2(x, y)
        End If
        Return translated
    End Function

    ''' <summary>
    ''' Transform a point from local space to world space
    ''' </summary>
    Public Function ToWorld(p As Vec2) As Vec2
        ' Apply rotation then translation
        If Math.Abs(RotationDegrees) > 0.0001F Then
            Dim rad = RotationDegrees * Math.PI / 180.0
            Dim cos = CSng(Math.Cos(rad))
            Dim sin = CSng(Math.Sin(rad))
            Dim x = p.X * cos - p.Y * sin
            Dim y = p.X * sin + p.Y * cos
            Return New Vec2(x, y) + Translation
        End If
        Return p + Translation
    End Function
End Structure
