' PLACEHOLDER: delete when the real classes land.
Namespace Global.DeckConfirmation
    Public Module MainModule
        Public _maestro As Modified_TruSEQ_DNA_Library_PrepMacros.vbproj.Maestro
    End Module
    Public Class DeckUtils
        Public Shared Function DoesConsumableExist(name As String) As Boolean
            Return False
        End Function
    End Class
    Public Class CDeckLocation
        Public DeckPosition, ConsumableName, MaestroConsumableName, MaestroConsumableDescription As String
        Public NumberOfStackedConsumables As Integer
        Public LocationType As Modified_TruSEQ_DNA_Library_PrepMacros.vbproj.Maestro.eLocationType
        Public Lid As Boolean
    End Class
    Public Class CDeck
        Public DeckLayoutList As New Dictionary(Of Integer, CDeckLocation)
    End Class
    Public Class CDeckPopulation
        Public DeckList As New Dictionary(Of Integer, CDeck)
        Public Sub InitializeMajorSteps(count As Integer, stepNames() As String, applicationName As String)
        End Sub
        Public Function LookupDeckNumber(location As String) As Integer
            Return 0
        End Function
        Public Sub AddConsumableToMajorStep(majorStep As Integer, location As String, locationType As Modified_TruSEQ_DNA_Library_PrepMacros.vbproj.Maestro.eLocationType, consumableName As String, facility As String, numStacked As Integer, lid As Boolean)
        End Sub
    End Class
    Public Class frmDeckLayout
        Inherits Form
        Public Sub PrepareContentForDisplay(folder As String, majorStep As Integer, population As CDeckPopulation)
        End Sub
    End Class
End Namespace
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
Partial Public Class Maestro
    Private Function GetStackedConsumablesAtLocation(location As String) As Integer
        Return 0
    End Function
End Class
