' Declares the ISdfNode contract, which carries per-node blend settings and fill and stroke
' colours, samples at a world point through Evaluate and reports a bounding box through GetAabb,
' plus enums for layer blending, render backend and node combining.
Imports System.Windows.Media

Public Interface ISdfNode
    Property Id As Integer
    Property Name As String
    Property BlendOp As SdfBlendOp
    Property SmoothK As Single
    Property CarveOffset As Single
    Property FillColor As Color
    Property StrokeColor As Color
    Property StrokeEnabled As Boolean
    Function Evaluate(world As Vec2) As SdfSample
    Function GetAabb() As RectF
End Interface

Public Enum LayerBlendMode As Integer
    Normal = 0
    Multiply = 1
    Screen = 2
    Add = 3
    Subtract = 4
End Enum

Public Enum RenderBackend As Integer
    Cpu = 0
    Gpu = 1
End Enum

Public Enum SdfBlendOp As Integer
    Union = 0
    Intersect = 1
    Subtract = 2
    Carve = 3
End Enum
