Imports System.Numerics

Public Module SdfMath
    ''' <summary>
    ''' Checks min first, so when min exceeds max every value below min returns min.
    ''' </summary>
    Public Function Clamp(v As Single, min As Single, max As Single) As Single
        If v < min Then Return min
        If v > max Then Return max
        Return v
    End Function

    Public Function SmoothStep(edge0 As Single, edge1 As Single, x As Single) As Single
        ' Maps x to 0 through 1 between the edges; with equal edges the division gives infinity or
        ' NaN, and NaN fails both comparisons in Clamp, so it passes through.
        Dim t = Clamp((x - edge0) / (edge1 - edge0), 0, 1)
        ' Hermite curve 3t² − 2t³: t = 0.5 gives 0.25 * (3 − 1) = 0.5.
        Return t * t * (3 - 2 * t)
    End Function

    Public Function Length(v As Vec2) As Single
        Return v.Length()
    End Function

    Public Function Max(a As Single, b As Single) As Single
        Return If(a > b, a, b)
    End Function

    Public Function Min(a As Single, b As Single) As Single
        Return If(a < b, a, b)
    End Function

    ''' <summary>
    ''' t is not clamped, so values outside 0 to 1 extrapolate: Lerp(0, 10, 2) = 20.
    ''' </summary>
    Public Function Lerp(a As Single, b As Single, t As Single) As Single
        Return a + (b - a) * t
    End Function
End Module
