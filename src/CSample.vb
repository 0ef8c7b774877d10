''' <summary>
''' One sample of the barcode index sheet or of the normalization sheet.
''' </summary>
Public Class CSample
    Public Property SampleID As String
    ''' <summary>Barcode index, 1 to 32.</summary>
    Public Property IndexID As Integer
    Public Property PoolID As String
    Public Property SourceWellID As String
    Public Property DestinationWellID As String
    ''' <summary>Sample volume (ul) that brings it to the target concentration.</summary>
    Public Property ConcentrationVolume As Double
End Class
