Imports System.IO
Imports MaestroHost

''' <summary>
''' Runs the vision checks of the deck camera for the Vision macros. Each detection looks at the deck
''' and keeps what it saw; the next store call turns that into a CVisionFeature, compared with what
''' the protocol expects. In simulation no camera is used and every detection sees what is expected.
''' </summary>
Public Class CVisionExecutor
    ''' <summary>The vision log file, one line per stored check when its store call asks for it.</summary>
    Public Shared ReadOnly LogFile As String = Path.Combine(Path.GetTempPath(), "VisionLog.txt")
    ''' <summary>
    ''' The features told to the operator by the Diagnose calls, listed and emptied by the next
    ''' OKToProceedForm.
    ''' </summary>
    Public Shared ReadOnly Diagnosed As New List(Of CVisionFeature)

    Private _simulation As Boolean
    Private _host As Maestro
    Private _camera As Camera
    Private _brightness As Integer
    ''' <summary>What the last detection saw, waiting for its store call.</summary>
    Private _last As CVisionFeature

    ''' <summary>Starts a session; out of simulation it connects the camera of host.</summary>
    Public Sub init(ByVal simulation As Boolean, ByVal host As Maestro)
        _simulation = simulation
        _host = host
        If Not simulation Then
            _camera = Camera.Of(host)
            _camera.Connected = True
        End If
    End Sub

    ''' <summary>Handed to the camera, when one is used.</summary>
    Public Property Brightness As Integer
        Get
            Return _brightness
        End Get
        Set(ByVal value As Integer)
            _brightness = value
            If _camera IsNot Nothing Then _camera.Brightness = value
        End Set
    End Property

    ''' <summary>Disconnects the camera; detections after it fail until the next init.</summary>
    Public Sub Release()
        If _camera IsNot Nothing Then _camera.Connected = False
    End Sub

    ''' <summary>The location under the camera, g_VisionDeckLocation.</summary>
    Private Function CameraPlace() As String
        Return CStr(_host.GetGlobalVariableValue("g_VisionDeckLocation"))
    End Function

    ''' <summary>location moved by letters and rows: ("A2", 1, 1) gives B3.</summary>
    Private Shared Function Offset(ByVal location As String, ByVal letters As Integer, ByVal rows As Integer) As String
        Return Chr(Asc(location(0)) + letters) & (CInt(location.Substring(1)) + rows)
    End Function

    Private Shared Function Describe(ByVal name As String, ByVal lid As Boolean) As String
        If name = String.Empty Then Return "empty"
        Return name & If(lid, " with lid", String.Empty)
    End Function

    ''' <summary>
    ''' Looks at the 2x2 block whose first position is first, in the order first, next letter, next
    ''' row, both (A2, B2, A3, B3); first is Nothing in simulation when the caller has no location.
    ''' A position differs when its consumable differs, or its lid where lids are given.
    ''' </summary>
    Private Sub SeeBlock(ByVal feature As String, ByVal first As String, ByVal expected() As CConsumable, ByVal lids() As Boolean)
        Dim rr As New CRecResult
        For i As Integer = 0 To 3
            If first IsNot Nothing Then rr.Locations(i) = Offset(first, i Mod 2, i \ 2)
            rr.Expected(i) = Describe(If(expected(i) Is Nothing, String.Empty, expected(i).Name), lids IsNot Nothing AndAlso lids(i))
            If _simulation Then
                rr.Seen(i) = rr.Expected(i)
            Else
                Dim view As Camera.View = _camera.See(rr.Locations(i))
                rr.Seen(i) = Describe(view.ConsumableName, lids IsNot Nothing AndAlso view.Lid)
            End If
            rr.errors(i) = rr.Seen(i) <> rr.Expected(i)
        Next
        _last = New CVisionFeature With {.Feature = feature, .RR = rr}
    End Sub

    ''' <summary>
    ''' Rec of the block whose first position is under the camera. The location types and stack
    ''' counts are not part of the check.
    ''' </summary>
    Public Sub RecF(ByVal c0 As CConsumable, ByVal c1 As CConsumable, ByVal c2 As CConsumable, ByVal c3 As CConsumable,
                    ByVal locTypes() As String, ByVal stacked() As Integer, ByVal lids() As Boolean)
        SeeBlock("Rec", If(_simulation, Nothing, CameraPlace()), {c0, c1, c2, c3}, lids)
    End Sub

    ''' <summary>
    ''' SD of the sunken block ending at location: A1 covers A0, B0, A1 and B1 (c0 to c3). Lids are
    ''' not part of the check.
    ''' </summary>
    Public Sub SunkenDeck(ByVal location As String, ByVal c0 As CConsumable, ByVal c1 As CConsumable, ByVal c2 As CConsumable, ByVal c3 As CConsumable)
        SeeBlock("SD", Offset(location, 0, -1), {c0, c1, c2, c3}, Nothing)
    End Sub

    ''' <summary>Whether the tip box under the camera holds tips.</summary>
    Public Sub TipDetect()
        _last = New CVisionFeature With {.Feature = "Tip", .Seen = If(_simulation OrElse _camera.See(CameraPlace()).Tips, "tips", "no tips")}
    End Sub

    ''' <summary>The stack count at location; in simulation the store call's expected count.</summary>
    Public Sub CalcHeight(ByVal location As String)
        _last = New CVisionFeature With {.Feature = "Height", .Seen = If(_simulation, Nothing, CStr(_camera.See(location).Stack))}
    End Sub

    ''' <summary>
    ''' The notched corner of the plate under the camera. The stack count or consumable that the
    ''' variants are given does not change what is seen of the top plate.
    ''' </summary>
    Private Sub DetectNotch(ByVal expectedNotch As String)
        _last = New CVisionFeature With {.Feature = "Notch", .Seen = If(_simulation, expectedNotch, _camera.See(CameraPlace()).Notch)}
    End Sub

    Public Sub NotchDetect_96(ByVal expectedNotch As String, ByVal stacked As Integer)
        DetectNotch(expectedNotch)
    End Sub

    Public Sub NotchDetect_96DWP(ByVal expectedNotch As String, ByVal c As CConsumable)
        DetectNotch(expectedNotch)
    End Sub

    Public Sub NotchDetect_384(ByVal expectedNotch As String, ByVal stacked As Integer)
        DetectNotch(expectedNotch)
    End Sub

    Public Sub NotchDetect_4Well(ByVal expectedNotch As String, ByVal c As CConsumable)
        DetectNotch(expectedNotch)
    End Sub

    Public Sub NotchDetect_12Well(ByVal expectedNotch As String, ByVal c As CConsumable)
        DetectNotch(expectedNotch)
    End Sub

    ''' <summary>
    ''' The four quadrants' light as "R,G,B" each, space-separated in quads (upper left, lower left,
    ''' upper right, lower right), and their average in goodLighting. In simulation every quadrant
    ''' reads mid-scale, 128,128,128.
    ''' </summary>
    Public Sub VisionDoLightingEvaluation(ByRef goodLighting As String, ByRef quads As String)
        Dim q()() As Integer = If(_simulation, Enumerable.Repeat(New Integer() {128, 128, 128}, 4).ToArray(), _camera.SeeLight())
        goodLighting = String.Join(",", Enumerable.Range(0, 3).Select(Function(c) CInt(q.Average(Function(rgb) rgb(c)))))
        quads = String.Join(" ", q.Select(Function(rgb) String.Join(",", rgb)))
    End Sub

    ''' <summary>
    ''' Adds the last detection to results as seen at location against expected (for Rec and SD, the
    ''' block's own expectations), and with log appends it to LogFile.
    ''' </summary>
    Private Sub Store(ByVal location As String, ByVal expected As String, ByVal results As Collection, ByVal log As Boolean)
        Dim f As CVisionFeature = _last
        f.DeckLocation = location
        If f.RR IsNot Nothing Then
            f.Expected = String.Join("|", f.RR.Expected)
            f.Seen = String.Join("|", f.RR.Seen)
        Else
            f.Expected = expected
            If f.Seen Is Nothing Then f.Seen = expected
        End If
        f.ErrorFlag = f.Seen <> f.Expected
        results.Add(f)
        If log Then
            File.AppendAllText(LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & f.ToString() & vbTab & If(f.ErrorFlag, "ERROR", "OK") & Environment.NewLine)
        End If
    End Sub

    ''' <summary>locations names the block's four positions joined by "|", as A2|B2|A3|B3.</summary>
    Public Sub storeRec(ByVal location As String, ByVal locations As String, ByVal results As Collection, ByVal log As Boolean)
        _last.RR.Locations = locations.Split("|"c)
        Store(location, Nothing, results, log)
    End Sub

    Public Sub StoreNotch(ByVal location As String, ByVal expectedNotch As String, ByVal results As Collection, ByVal log As Boolean)
        Store(location, expectedNotch, results, log)
    End Sub

    Public Sub storeHeight(ByVal location As String, ByVal expected As String, ByVal results As Collection, ByVal log As Boolean)
        Store(location, expected, results, log)
    End Sub

    ''' <summary>Every stack (numStacks is "ALL") is expected to hold tips.</summary>
    Public Sub storeTips(ByVal location As String, ByVal numStacks As String, ByVal results As Collection, ByVal log As Boolean)
        Store(location, "tips", results, log)
    End Sub

    Public Sub storeDiagnoseSunkenDeck(ByVal location As String, ByVal results As Collection, ByVal log As Boolean)
        Store(location, Nothing, results, log)
    End Sub

    ''' <summary>Tells the operator text about f in a small dialog over the host window.</summary>
    Private Sub Tell(ByVal f As CVisionFeature, ByVal text As String)
        Diagnosed.Add(f)
        Using form As New Form With {.Text = "Vision check", .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                     .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent}
            Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(10)}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            panel.Controls.Add(New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(500, 0)})
            panel.Controls.Add(ok)
            form.Controls.Add(panel)
            form.AcceptButton = ok
            form.CancelButton = ok
            form.ShowDialog(_host.HostWindow)
        End Using
    End Sub

    ''' <summary>The flagged positions of a block, one line each.</summary>
    Private Shared Function BlockLines(ByVal f As CVisionFeature) As String
        Return String.Join(vbCrLf, Enumerable.Range(0, 4).Where(Function(i) f.RR.errors(i)).Select(
                           Function(i) f.RR.Locations(i) & ": expected " & f.RR.Expected(i) & ", seen " & f.RR.Seen(i)))
    End Function

    Public Sub DiagnoseRec(ByVal f As CVisionFeature)
        Tell(f, "Wrong consumable or lid in the block at " & f.DeckLocation & ":" & vbCrLf & BlockLines(f))
    End Sub

    Public Sub DiagnoseSunkenDeck(ByVal f As CVisionFeature)
        Tell(f, "Wrong consumable on the sunken deck at " & f.DeckLocation & ":" & vbCrLf & BlockLines(f))
    End Sub

    Public Sub DiagnoseHeight(ByVal f As CVisionFeature)
        Tell(f, "Wrong stack at " & f.DeckLocation & ": expected " & f.Expected & " stacked, seen " & f.Seen & ".")
    End Sub

    Public Sub DiagnoseNotch(ByVal f As CVisionFeature)
        Tell(f, "Turned plate at " & f.DeckLocation & ": expected the notch at corner " & f.Expected & ", seen at " & f.Seen & ".")
    End Sub

    Public Sub DiagnoseNotch_96(ByVal f As CVisionFeature)
        Tell(f, "Turned 96-well plate at " & f.DeckLocation & ": expected the notch at corner " & f.Expected & ", seen at " & f.Seen & ".")
    End Sub

    Public Sub DiagnoseTip(ByVal f As CVisionFeature)
        Tell(f, "The tip box at " & f.DeckLocation & " lacks tips.")
    End Sub
End Class
