Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Rendering
Imports PhantomCanvas.Core.Scene

Namespace Interop
    Public Class CoreTypes
        ' This class provides any convenience accessors or factories
        ' that the C# layer needs to interact with the VB.NET core DLL.

        ' If you find yourself calling a deep VB.NET property or complex method
        ' from C#, add a thin wrapper here instead (e.g., X(vec), Y(vec)).

        Public Shared Function CreateVec2(ByVal x As Single, ByVal y As Single) As Vec2
            Return New Vec2(x, y)
        End Function

        Public Shared Function CreateDocument(ByVal name As String) As Document
            Return New Document() With {.Name = name}
        End Function

        ' Vec2 component accessors (avoid complex property access chains in C#)
        Public Shared Function X(ByVal vec As Vec2) As Single
            Return vec.X
        End Function

        Public Shared Function Y(ByVal vec As Vec2) As Single
            Return vec.Y
        End Function

        ' AABB component accessors
        Public Shared Function AabbLeft(ByVal aabb As Aabb) As Single
            Return aabb.Min.X
        End Function

        Public Shared Function AabbTop(ByVal aabb As Aabb) As Single
            Return aabb.Min.Y
        End Function

        Public Shared Function AabbRight(ByVal aabb As Aabb) As Single
            Return aabb.Max.X
        End Function

        Public Shared Function AabbBottom(ByVal aabb As Aabb) As Single
            Return aabb.Max.Y
        End Function

        Public Shared Function AabbWidth(ByVal aabb As Aabb) As Single
            Return aabb.Max.X - aabb.Min.X
        End Function

        Public Shared Function AabbHeight(ByVal aabb As Aabb) As Single
            Return aabb.Max.Y - aabb.Min.Y
        End Function

        ' HitTestResult accessors (avoid C# type resolution issues with value types)
        Public Shared Function GetNode(ByVal result As HitTestResult) As PhantomCanvas.Core.Nodes.SdfNode
            Return result.Node
        End Function

        Public Shared Function GetDistance(ByVal result As HitTestResult) As Single
            Return result.Distance
        End Function
    End Class
End Namespace
