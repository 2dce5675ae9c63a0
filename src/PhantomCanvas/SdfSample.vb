''' <summary>
''' Value pair holding a Single distance and an Integer object id, both set together by the
''' constructor.
''' </summary>
Public Structure SdfSample
    Public Distance As Single
    Public ObjectId As Integer

    Public Sub New(distance As Single, objectId As Integer)
        Me.Distance = distance
        Me.ObjectId = objectId
    End Sub
End Structure
