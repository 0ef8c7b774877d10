''' <summary>
''' The samples of the barcode index sheet, read by CReadIndexWorkbook.
''' </summary>
Public Class CIndex
    Public Property SampleList As New List(Of CSample)

    Public ReadOnly Property NumberOfSamples As Integer
        Get
            Return SampleList.Count
        End Get
    End Property

    ''' <summary>Highest index ID; 0 when there is no sample.</summary>
    Public ReadOnly Property MaxBarcodeIndex As Integer
        Get
            Return SampleList.Select(Function(s) s.IndexID).DefaultIfEmpty(0).Max()
        End Get
    End Property

    ''' <summary>Lowest column among the source wells.</summary>
    Public ReadOnly Property SourceWellColumnStart As Integer
        Get
            Return SampleList.Select(Function(s) Column(s.SourceWellID)).DefaultIfEmpty(0).Min()
        End Get
    End Property

    ''' <summary>Lowest column among the destination wells.</summary>
    Public ReadOnly Property DestinationWellColumnStart As Integer
        Get
            Return SampleList.Select(Function(s) Column(s.DestinationWellID)).DefaultIfEmpty(0).Min()
        End Get
    End Property

    ''' <summary>
    ''' True when every sample's source well is its destination well moved by the same number of
    ''' columns, so the whole block can be moved at once.
    ''' </summary>
    Public ReadOnly Property IsOneToOneMap As Boolean
        Get
            Dim offsets As New List(Of Integer)
            For Each s As CSample In SampleList
                Dim sourceRow, sourceCol, destinationRow, destinationCol As Integer
                GetRowColBasedOnWellID(s.SourceWellID, sourceRow, sourceCol)
                GetRowColBasedOnWellID(s.DestinationWellID, destinationRow, destinationCol)
                If sourceRow <> destinationRow Then Return False
                offsets.Add(destinationCol - sourceCol)
            Next
            Return offsets.Distinct().Count() <= 1
        End Get
    End Property

    Private Shared Function Column(ByVal wellID As String) As Integer
        Dim row, col As Integer
        GetRowColBasedOnWellID(wellID, row, col)
        Return col
    End Function
End Class
