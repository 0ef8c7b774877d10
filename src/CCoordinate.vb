''' <summary>
''' A taught position of the deck, in the units of GetTaughtPosition.
''' </summary>
Public Class CCoordinate
    Public Property XCoordinate As Single
    Public Property YCoordinate As Single
    Public Property ZCoordinate As Single
End Class
