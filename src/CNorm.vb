''' <summary>
''' One sample of the normalization sheet: its source well and the sample with its volume.
''' </summary>
Public Class CNorm
    Public Property SourceWellID As String
    Public Property Sample As CSample
End Class
