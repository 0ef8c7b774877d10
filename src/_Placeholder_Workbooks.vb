' PLACEHOLDER: delete when the real classes land.
Public Class CPlates
    Public HostWindow As IWin32Window
    Public ExcelWorkBookName As String
    Public IsCancel As Boolean
    Public NumberOfColumns As Integer
    Public PlateList As List(Of CPlateLayout)
    Public Sub ReadPlateLayoutSpreadSheet(fileName As String, sheetName As String, isShowSimplePlateInfo As Boolean)
    End Sub
End Class
Public Class CPlateLayout
    Public PlateDeckID As String
    Public Sub GetColAndRowByReagentColumn(reagentColumn As String, volume As Double, ByRef row As Integer, ByRef col As Integer, ByRef startCol As Integer, ByRef errorMessage As String)
    End Sub
End Class
Public Class CSample
    Public SampleID, PoolID, SourceWellID, DestinationWellID As String
    Public IndexID As Integer
    Public ConcentrationVolume As Double
End Class
Public Class CIndex
    Public SampleList As List(Of CSample)
    Public NumberOfSamples, MaxBarcodeIndex, SourceWellColumnStart, DestinationWellColumnStart As Integer
    Public IsOneToOneMap As Boolean
End Class
Public Class CReadIndexWorkbook
    Public Function ReadIndexWorkbook(fileName As String, sheetName As String) As CIndex
        Return Nothing
    End Function
End Class
Public Class CNorm
    Public SourceWellID As String
    Public Sample As CSample
End Class
Public Class frmNorm
    Inherits Form
    Public IsCancel As Boolean
    Public NormalizationList As List(Of CNorm)
    Public NumberOfSampleColumns As Integer
    Public TotalVolume As Double
    Public Sub New(fileName As String, sheetName As String)
    End Sub
End Class
Public Module WellModule
    Public Sub GetRowColBasedOnWellID(wellID As String, ByRef row As Integer, ByRef col As Integer)
    End Sub
End Module
