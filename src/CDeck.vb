Namespace Global.DeckConfirmation
    ''' <summary>
    ''' The deck of one major step: its name and its 24 locations, keyed by
    ''' CDeckPopulation.LookupDeckNumber.
    ''' </summary>
    Public Class CDeck
        Public Property StepName As String
        Public Property DeckLayoutList As New Dictionary(Of Integer, CDeckLocation)
    End Class
End Namespace
