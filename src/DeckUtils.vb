Imports CaliperLifeSciences.Shared.Consumables

Namespace Global.DeckConfirmation
    Public Class DeckUtils
        ''' <summary>
        ''' Whether the consumables database holds a consumable of exactly this name (the match is
        ''' case-sensitive, as in Maestro.GetMasterConsumable).
        ''' </summary>
        Public Shared Function DoesConsumableExist(ByVal name As String) As Boolean
            Dim consumables() As clsConsumable = Nothing
            Call New clsConsumablesAPI().Get_All_Consumables(consumables)
            Return consumables.Any(Function(c) c IsNot Nothing AndAlso c.ConsumableName = name)
        End Function
    End Class
End Namespace
