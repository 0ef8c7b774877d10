' PLACEHOLDER: delete when the real classes land.
Public Class CCoordinate
    Public XCoordinate, YCoordinate, ZCoordinate As Single
End Class
Public Class CDeckInfo
    Public DeckID, LayoutName As String
    Public DeckNumber, NumStackedPlates As Integer
    Public ConsumableHeight, PickZHeight As Double
    Public IsSunkenDeckNGS, IsConflict, IsEmpty As Boolean
    Public TaughtCoordinate As CCoordinate
    Public Sub New(deckID As String)
    End Sub
End Class
