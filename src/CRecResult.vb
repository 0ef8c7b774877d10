''' <summary>
''' The result of a vision check of a 2x2 block (Rec, SD): per position, in the _loc order of the
''' macro (A2, B2, A3, B3 for block A2), what was expected, what was seen and whether they differ.
''' </summary>
Public Class CRecResult
    Public Property Locations As String() = New String(3) {}
    Public Property Expected As String() = New String(3) {}
    Public Property Seen As String() = New String(3) {}
    Public Property errors As Boolean() = New Boolean(3) {}
End Class
