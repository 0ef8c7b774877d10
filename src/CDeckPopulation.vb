Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

Namespace Global.DeckConfirmation
    ''' <summary>
    ''' What stands on the deck in each major step of the protocol, one CDeck per step 1 to n.
    ''' </summary>
    Public Class CDeckPopulation
        ''' <summary>
        ''' The deck locations in deck number order: LookupDeckNumber gives A0 1, A5 6, B0 7 and D5 24.
        ''' </summary>
        Private Shared ReadOnly Locations() As String = {"A0", "A1", "A2", "A3", "A4", "A5",
                                                         "B0", "B1", "B2", "B3", "B4", "B5",
                                                         "C0", "C1", "C2", "C3", "C4", "C5",
                                                         "D0", "D1", "D2", "D3", "D4", "D5"}

        Public Property ApplicationName As String
        ''' <summary>The deck of each major step, keyed by step number.</summary>
        Public Property DeckList As New Dictionary(Of Integer, CDeck)

        ''' <summary>
        ''' Makes one deck for each major step 1 to count, named from stepNames(step), each with all
        ''' 24 locations unused and empty.
        ''' </summary>
        Public Sub InitializeMajorSteps(ByVal count As Integer, ByVal stepNames() As String, ByVal applicationName As String)
            Me.ApplicationName = applicationName
            DeckList.Clear()
            For majorStep As Integer = 1 To count
                Dim deck As New CDeck With {.StepName = stepNames(majorStep)}
                For Each location As String In Locations
                    deck.DeckLayoutList.Add(LookupDeckNumber(location), New CDeckLocation With {.DeckPosition = location})
                Next
                DeckList.Add(majorStep, deck)
            Next
        End Sub

        ''' <summary>
        ''' The key of location in a deck's DeckLayoutList, 1 to 24; 0, which no deck holds, for any
        ''' other text.
        ''' </summary>
        Public Function LookupDeckNumber(ByVal location As String) As Integer
            Return Array.IndexOf(Locations, location) + 1
        End Function

        ''' <summary>
        ''' Fills location of majorStep. The location type's name becomes MaestroConsumableDescription.
        ''' </summary>
        Public Sub AddConsumableToMajorStep(ByVal majorStep As Integer, ByVal location As String, ByVal locationType As Maestro.eLocationType,
                                            ByVal consumableName As String, ByVal facility As String, ByVal numStacked As Integer, ByVal lid As Boolean)
            Dim deckLocation As CDeckLocation = DeckList(majorStep).DeckLayoutList(LookupDeckNumber(location))
            deckLocation.LocationType = locationType
            deckLocation.MaestroConsumableDescription = locationType.ToString()
            deckLocation.ConsumableName = consumableName
            deckLocation.MaestroConsumableName = facility
            deckLocation.NumberOfStackedConsumables = numStacked
            deckLocation.Lid = lid
        End Sub
    End Class
End Namespace
