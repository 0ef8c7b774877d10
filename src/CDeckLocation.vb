Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

Namespace Global.DeckConfirmation
    ''' <summary>
    ''' What stands at one deck location in one major step. An unused location has an empty
    ''' ConsumableName, LocationType Unused and no stacked consumables.
    ''' </summary>
    Public Class CDeckLocation
        ''' <summary>The location name, A0 to D5.</summary>
        Public Property DeckPosition As String = String.Empty
        Public Property ConsumableName As String = String.Empty
        ''' <summary>
        ''' The facility name, for example "B2 Consumable"; it becomes the plate name in the host's
        ''' layout. Empty when no consumable is named.
        ''' </summary>
        Public Property MaestroConsumableName As String = String.Empty
        ''' <summary>The name of the location type, for example Magnet.</summary>
        Public Property MaestroConsumableDescription As String = String.Empty
        Public Property NumberOfStackedConsumables As Integer
        Public Property LocationType As Maestro.eLocationType = Maestro.eLocationType.Unused
        Public Property Lid As Boolean
    End Class
End Namespace
