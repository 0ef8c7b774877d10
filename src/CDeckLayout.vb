''' <summary>
''' A snapshot of a deck layout taken by SaveDeckLayout: location to consumable name.
''' </summary>
Public Class CDeckLayout
    Public Property DeckLayoutName As String
    Public Property DeckLayoutDictionary As New Dictionary(Of String, String)
End Class
