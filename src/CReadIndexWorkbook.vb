''' <summary>
''' Reads the barcode index sheet: from row 2 down to the first empty A cell, A sample ID, B index
''' ID (1 to 32), C pool ID, D destination well.
''' </summary>
Public Class CReadIndexWorkbook
    ''' <summary>
    ''' Each sample's source well is the adapter plate well of its index, My.Settings Index1 to
    ''' Index32. A missing sheet gives an index without samples.
    ''' </summary>
    Public Function ReadIndexWorkbook(ByVal fileName As String, ByVal sheetName As String) As CIndex
        Dim index As New CIndex
        ReadWorksheet(fileName, sheetName,
            Sub(oSheet As Object)
                If oSheet Is Nothing Then Return
                Dim row As Integer = 2
                While oSheet.Cells(row, 1).Value IsNot Nothing
                    Dim sample As New CSample
                    sample.SampleID = CStr(oSheet.Cells(row, 1).Value)
                    sample.IndexID = CInt(oSheet.Cells(row, 2).Value)
                    sample.PoolID = CStr(oSheet.Cells(row, 3).Value)
                    sample.DestinationWellID = CStr(oSheet.Cells(row, 4).Value)
                    sample.SourceWellID = CStr(My.Settings("Index" & sample.IndexID))
                    index.SampleList.Add(sample)
                    row += 1
                End While
            End Sub)
        Return index
    End Function
End Class
