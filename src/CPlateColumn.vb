''' <summary>
''' One plate column of the plate layout sheet: the reagent it holds and what is left in its wells.
''' </summary>
Public Class CPlateColumn
    ''' <summary>Plate column, 1 to 12.</summary>
    Public Property PlateColumn As Integer
    Public Property ReagentColumn As String
    Public Property ReagentName As String
    ''' <summary>Volume (ul) each well holds at the start.</summary>
    Public Property VolumePerWell As Double
    ''' <summary>Volume (ul) left in rows 1 to 8, at indexes 0 to 7.</summary>
    Public Property WellVolumes As Double()
End Class
