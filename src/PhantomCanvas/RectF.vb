''' <summary>
''' Axis-aligned rectangle in world units, as the quad tree stores and queries it.
''' </summary>
Public Structure RectF
    Public X As Single
    Public Y As Single
    Public Width As Single
    Public Height As Single

    Public Sub New(x As Single, y As Single, width As Single, height As Single)
        Me.X = x
        Me.Y = y
        Me.Width = width
        Me.Height = height
    End Sub

    Public ReadOnly Property Left As Single
        Get
            Return X
        End Get
    End Property

    Public ReadOnly Property Top As Single
        Get
            Return Y
        End Get
    End Property

    ''' <summary>
    ''' Right and Bottom are worked out on each read from position plus size, so changing X or Width
    ''' moves them; X 10 with Width 5 gives Right 15.
    ''' </summary>
    Public ReadOnly Property Right As Single
        Get
            Return X + Width
        End Get
    End Property

    Public ReadOnly Property Bottom As Single
        Get
            Return Y + Height
        End Get
    End Property

    ''' <summary>
    ''' The comparisons are inclusive, so rectangles that only share an edge still count as
    ''' intersecting: a Right of 15 against another Left of 15 returns True.
    ''' </summary>
    Public Function Intersects(other As RectF) As Boolean
        Return other.Left <= Right AndAlso other.Right >= Left AndAlso other.Top <= Bottom AndAlso other.Bottom >= Top
    End Function
End Structure
