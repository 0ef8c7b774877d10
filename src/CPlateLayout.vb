''' <summary>
''' One plate of the plate layout sheet, with its columns.
''' </summary>
Public Class CPlateLayout
    Public Property PlateName As String
    Public Property PlateDeckID As String
    Public Property Columns As New List(Of CPlateColumn)

    ''' <summary>
    ''' Takes volume from the first well of reagentColumn that still holds it, going down each of
    ''' the reagent's plate columns (rows 1 to 8) and then on to its next column. row and col give
    ''' that well and startCol the reagent's first plate column. When there is no such well,
    ''' errorMessage names the reagent and the volume.
    ''' </summary>
    Public Sub GetColAndRowByReagentColumn(ByVal reagentColumn As String, ByVal volume As Double, ByRef row As Integer, _
                                           ByRef col As Integer, ByRef startCol As Integer, ByRef errorMessage As String)
        Dim reagentColumns As List(Of CPlateColumn) = Columns.Where(Function(c) c.ReagentColumn = reagentColumn) _
                                                             .OrderBy(Function(c) c.PlateColumn).ToList()
        errorMessage = String.Empty
        For Each c As CPlateColumn In reagentColumns
            For well As Integer = 0 To 7
                If c.WellVolumes(well) >= volume Then
                    c.WellVolumes(well) -= volume
                    row = well + 1
                    col = c.PlateColumn
                    startCol = reagentColumns(0).PlateColumn
                    Exit Sub
                End If
            Next
        Next
        errorMessage = "Reagent column " & reagentColumn & _
                       If(reagentColumns.Count > 0, " (" & reagentColumns(0).ReagentName & ")", "") & " of plate " & PlateName & " (" & PlateDeckID & _
                       ") has no well with " & volume & " ul left."
    End Sub
End Class
