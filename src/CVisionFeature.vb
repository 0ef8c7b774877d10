''' <summary>
''' One stored vision check: what was expected and what the camera saw at DeckLocation, with
''' ErrorFlag set when they differ.
''' </summary>
Public Class CVisionFeature
    ''' <summary>"Rec", "Notch", "Height", "Tip" or "SD".</summary>
    Public Property Feature As String
    ''' <summary>The location checked; for Rec and SD, the location the macro stored it under.</summary>
    Public Property DeckLocation As String
    Public Property ErrorFlag As Boolean
    ''' <summary>The result per position, for Rec and SD; Nothing for the others.</summary>
    Public Property RR As CRecResult
    ''' <summary>
    ''' A notch corner, a stack count or "tips"; for Rec and SD, the four positions joined by "|".
    ''' </summary>
    Public Property Expected As String
    Public Property Seen As String

    ''' <summary>One line for the operator and the log, naming a block's four positions.</summary>
    Public Overrides Function ToString() As String
        Return Feature & " at " & If(RR Is Nothing, DeckLocation, String.Join("|", RR.Locations)) & ": expected " & Expected & ", seen " & Seen
    End Function
End Class
