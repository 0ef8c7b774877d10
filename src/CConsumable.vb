''' <summary>
''' A consumable as the vision checks know it: what the camera can tell it by and the corner of its
''' notch (at most one Notch flag is expected to be set).
''' </summary>
Public Class CConsumable
    Public Property Name As String
    Public Property Category As String
    Public Property Density As Integer
    Public Property Height As Double
    Public Property WellShape As String
    Public Property Color As String
    Public Property NotchUL As Boolean
    Public Property NotchLL As Boolean
    Public Property NotchUR As Boolean
    Public Property NotchLR As Boolean
End Class
