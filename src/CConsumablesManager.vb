Imports CaliperLifeSciences.Shared.Consumables

''' <summary>
''' The consumables the vision checks know, by name.
''' </summary>
Public Class CConsumablesManager
    Private ReadOnly _consumables As New Dictionary(Of String, CConsumable)

    ''' <summary>
    ''' Loads every consumable of source. Source "" (the only one used) is the consumables database,
    ''' read through clsConsumablesAPI.
    ''' </summary>
    Public Sub LoadConsumables(ByVal source As String)
        Dim database() As clsConsumable = Nothing
        Call New clsConsumablesAPI().Get_All_Consumables(database)

        _consumables.Clear()
        For Each c As clsConsumable In database
            If c IsNot Nothing Then
                _consumables(c.ConsumableName) = New CConsumable With {
                    .Name = c.ConsumableName, .Category = c.Category, .Density = c.Density, .Height = c.Height,
                    .WellShape = c.WellShape, .Color = c.Color,
                    .NotchUL = c.NotchUL, .NotchLL = c.NotchLL, .NotchUR = c.NotchUR, .NotchLR = c.NotchLR}
            End If
        Next
    End Sub

    ''' <summary>The consumable named name; a name not loaded throws.</summary>
    Public Function Consumable(ByVal name As String) As CConsumable
        Return _consumables(name)
    End Function
End Class
