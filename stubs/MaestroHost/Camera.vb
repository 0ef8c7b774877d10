' Stand-in for the deck camera, a device that is not to be had: it holds what the camera sees at each
' deck location and the light in the four quadrants of its view, as the runner's scene lines (or a
' test) set them. One camera per host; an unset location is seen empty.
Imports System.Runtime.CompilerServices
Imports CaliperLifeSciences.VSTA.MaestroMacroHost

Namespace MaestroHost
    Public Class Camera
        ''' <summary>What the camera sees at one location.</summary>
        Public Class View
            ''' <summary>The consumable's name, "" when the location is empty.</summary>
            Public Property ConsumableName As String = String.Empty
            ''' <summary>The notched corner of the top plate: ul, ll, ur or lr; "" for none.</summary>
            Public Property Notch As String = String.Empty
            Public Property Stack As Integer
            Public Property Tips As Boolean
            Public Property Lid As Boolean
        End Class

        Private Shared ReadOnly Cameras As New ConditionalWeakTable(Of Application, Camera)

        Private ReadOnly Views As New Dictionary(Of String, View)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>R, G and B of the upper left, lower left, upper right and lower right quadrants.</summary>
        Private _quadrants As Integer()() = {New Integer() {0, 0, 0}, New Integer() {0, 0, 0}, New Integer() {0, 0, 0}, New Integer() {0, 0, 0}}
        Public Property Brightness As Integer
        ''' <summary>Set by the vision session that uses the camera; a camera not connected sees nothing.</summary>
        Public Property Connected As Boolean

        ''' <summary>The camera of host.</summary>
        Public Shared Function [Of](host As Application) As Camera
            Return Cameras.GetValue(host, Function(h) New Camera())
        End Function

        ''' <summary>What the camera sees at location.</summary>
        Public Function See(location As String) As View
            If Not Connected Then Throw New InvalidOperationException("The camera is not connected.")
            If Views.ContainsKey(location) Then Return Views(location)
            Return New View()
        End Function

        ''' <summary>R, G and B of the four quadrants: upper left, lower left, upper right, lower right.</summary>
        Public Function SeeLight() As Integer()()
            If Not Connected Then Throw New InvalidOperationException("The camera is not connected.")
            Return _quadrants
        End Function

        ''' <summary>
        ''' Sets the scene from the rest of a runner line: "LOCATION consumable=NAME notch=ul|ll|ur|lr
        ''' stack=N tips=yes|no lid=yes|no" (fields left out are empty or no; stack is 1 when a
        ''' consumable is named) or "light R,G,B R,G,B R,G,B R,G,B".
        ''' </summary>
        Public Sub SetScene(line As String)
            Dim words() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words(0).ToLowerInvariant() = "light" Then
                _quadrants = words.Skip(1).Take(4).Select(Function(w) w.Split(","c).Select(Function(v) CInt(v)).ToArray()).ToArray()
                Return
            End If
            Dim view As New View With {.Stack = -1}
            For Each word As String In words.Skip(1)
                Dim key As String = word.Split("="c)(0).ToLowerInvariant()
                Dim value As String = word.Substring(word.IndexOf("="c) + 1)
                Select Case key
                    Case "consumable" : view.ConsumableName = value
                    Case "notch" : view.Notch = value.ToLowerInvariant()
                    Case "stack" : view.Stack = CInt(value)
                    Case "tips" : view.Tips = value.ToLowerInvariant() = "yes"
                    Case "lid" : view.Lid = value.ToLowerInvariant() = "yes"
                    Case Else : Throw New ArgumentException("Unknown scene field: " & word)
                End Select
            Next
            If view.Stack < 0 Then view.Stack = If(view.ConsumableName = String.Empty, 0, 1)
            Views(words(0)) = view
        End Sub
    End Class
End Namespace
