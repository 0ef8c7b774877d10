' PLACEHOLDER: delete when the real classes land.
Public Class CConsumable
    Public Name, Category, WellShape, Color As String
    Public Density As Integer
    Public Height As Double
    Public NotchUL, NotchLL, NotchUR, NotchLR As Boolean
End Class
Public Class CConsumablesManager
    Public Sub LoadConsumables(source As String)
    End Sub
    Public Function Consumable(name As String) As CConsumable
        Return Nothing
    End Function
End Class
Public Class CRecResult
    Public errors(3) As Boolean
End Class
Public Class CVisionFeature
    Public Feature, DeckLocation As String
    Public ErrorFlag As Boolean
    Public RR As CRecResult
End Class
Public Class CVisionExecutor
    Public Brightness As Integer
    Public Sub init(simulation As Boolean, host As Maestro)
    End Sub
    Public Sub Release()
    End Sub
    Public Sub RecF(c0 As CConsumable, c1 As CConsumable, c2 As CConsumable, c3 As CConsumable, locTypes() As String, stacked() As Integer, lids() As Boolean)
    End Sub
    Public Sub TipDetect()
    End Sub
    Public Sub CalcHeight(location As String)
    End Sub
    Public Sub NotchDetect_96(expectedNotch As String, stacked As Integer)
    End Sub
    Public Sub NotchDetect_96DWP(expectedNotch As String, c As CConsumable)
    End Sub
    Public Sub NotchDetect_384(expectedNotch As String, stacked As Integer)
    End Sub
    Public Sub NotchDetect_4Well(expectedNotch As String, c As CConsumable)
    End Sub
    Public Sub NotchDetect_12Well(expectedNotch As String, c As CConsumable)
    End Sub
    Public Sub SunkenDeck(location As String, c0 As CConsumable, c1 As CConsumable, c2 As CConsumable, c3 As CConsumable)
    End Sub
    Public Sub VisionDoLightingEvaluation(ByRef goodLighting As String, ByRef quads As String)
    End Sub
    Public Sub storeRec(location As String, locations As String, results As Collection, log As Boolean)
    End Sub
    Public Sub StoreNotch(location As String, expectedNotch As String, results As Collection, log As Boolean)
    End Sub
    Public Sub storeHeight(location As String, expected As String, results As Collection, log As Boolean)
    End Sub
    Public Sub storeTips(location As String, numStacks As String, results As Collection, log As Boolean)
    End Sub
    Public Sub storeDiagnoseSunkenDeck(location As String, results As Collection, log As Boolean)
    End Sub
    Public Sub DiagnoseHeight(f As CVisionFeature)
    End Sub
    Public Sub DiagnoseNotch(f As CVisionFeature)
    End Sub
    Public Sub DiagnoseNotch_96(f As CVisionFeature)
    End Sub
    Public Sub DiagnoseRec(f As CVisionFeature)
    End Sub
    Public Sub DiagnoseSunkenDeck(f As CVisionFeature)
    End Sub
    Public Sub DiagnoseTip(f As CVisionFeature)
    End Sub
End Class
Public Class OKToProceedForm
    Inherits Form
    Public OKToProceed As Boolean
End Class
