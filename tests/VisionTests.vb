Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj
Imports MaestroHost

''' <summary>
''' Each test declares the deck through Deck and uses scene lines to say what the camera reports at
''' each location. It then runs detection and store macros. Finally it checks the globals, the
''' shared log file and the texts of the dialogs raised by VisionCheckIfOkToProceed.
''' </summary>
Public Class VisionTests
    ''' <summary>Major step 1 as a protocol declares it, put in the host's MainLayout.</summary>
    Private Shared ReadOnly Deck() As String = {
        "global g_NumberOfMajorSteps = 1", "global g_StepName1 = Prep", "global g_ApplicationName = TruSeq", "global g_MajorStep = 1",
        "global g_VisionDeckLocation = A2", "global g_VisionOKToProceed_SingleLocation = False", "global g_VisionConsumableName =",
        "global g_VisionConsumableCategory =", "global g_VisionConsumableDensity = 0", "global g_VisionConsumableHeight = 0",
        "global g_VisionConsumableWellShape =", "global g_VisionLogToDatabase = True", "global g_ApplicationAborted = False",
        "global g_VisionInSimMode = 0", "global g_VisionSingleLocation_HasRiser = False",
        "global g_VisionLighting_A2 = 0,0,0", "global g_VisionLighting_A2Quads =", "deck MainLayout",
        "run InitializeDeckData",
        "run PopulateDeckLocation A0,TipBox150ul,RecessedPosition,1,False",
        "run PopulateDeckLocation B0,TipBox150ul,RecessedPosition,1,False",
        "run PopulateDeckLocation A1,TipBox150ul,RecessedPosition,1,False",
        "run PopulateDeckLocation A2,BioRad96PCR,PlateLocator,1,False",
        "run PopulateDeckLocation B2,DeepWell96,CPAC_Deepwell,1,False",
        "run PopulateDeckLocation A3,Greiner384,Shaker384,2,True",
        "run PopulateDeckLocation A4,Reservoir4Well,CPAC_Reservoir,1,False",
        "run PopulateDeckLocation B4,Reservoir12Col,CPAC_Reservoir,1,False",
        "run PopulateMaestroDeckForStep MainLayout"}

    ''' <summary>
    ''' Every scene line agrees with the deck: consumable, notch corner, stack count, lid and tips
    ''' per location. The light line gives four readings of three values each.
    ''' </summary>
    Private Shared ReadOnly Matching() As String = {
        "scene A0 consumable=TipBox150ul tips=yes", "scene B0 consumable=TipBox150ul tips=yes", "scene A1 consumable=TipBox150ul tips=yes",
        "scene A2 consumable=BioRad96PCR notch=ul", "scene B2 consumable=DeepWell96 notch=ur",
        "scene A3 consumable=Greiner384 notch=ll stack=2 lid=yes", "scene A4 consumable=Reservoir4Well notch=lr",
        "scene B4 consumable=Reservoir12Col notch=ul", "scene light 100,110,120 110,120,130 120,130,140 130,140,150"}

    ''' <summary>Matching, then a turned plate at A2, a wrong plate at B2 and a wrong stack at A3.</summary>
    Private Shared ReadOnly Faulty() As String = Matching.Concat({
        "scene A2 consumable=BioRad96PCR notch=lr", "scene B2 consumable=BioRad96PCR notch=ul",
        "scene A3 consumable=Greiner384 notch=ll stack=1 lid=yes"}).ToArray()

    ''' <summary>
    ''' The deck lines go first and a test's extra lines after them, so scene and property lines
    ''' follow the deck setup. The simulation check runs after any SimulationMode property those
    ''' lines set.
    ''' </summary>
    Private Shared Function Session(ParamArray lines() As String) As Maestro
        Dim app As Maestro = NewMaestro(Deck.Concat(lines).ToArray())
        Run(app, "run VisionInit", "run VisionCheckSimulationMode", "run VisionSetCurrentLayoutName MainLayout")
        Return app
    End Function

    ''' <summary>
    ''' The location global is set before the macros, because they take their location from
    ''' g_VisionDeckLocation.
    ''' </summary>
    Private Shared Sub At(app As Maestro, location As String, ParamArray macros() As String)
        Run(app, "global g_VisionDeckLocation = " & location)
        Run(app, macros.Select(Function(m) "run " & m).ToArray())
    End Sub

    ''' <summary>Every detection with its store, as a protocol runs them.</summary>
    Private Shared Sub CheckDeck(app As Maestro)
        ' Rec macros run once per block (A2, C2, A4, C4). The logged Rec line for A2 covers A2,
        ' B2, A3 and B3 together.
        At(app, "A2", "VisionRecA2", "VisionStoreRec")
        At(app, "C2", "VisionRecC2", "VisionStoreRec")
        At(app, "A4", "VisionRecA4", "VisionStoreRec")
        At(app, "C4", "VisionRecC4", "VisionStoreRec")
        ' Each remaining location is set up with VisionSetCurrentDeckLocationAndConsumable before
        ' its check, and each check is followed by its store macro.
        At(app, "A2", "VisionSetCurrentDeckLocationAndConsumable", "VisionNotchOn96", "VisionStoreNotch")
        At(app, "B2", "VisionSetCurrentDeckLocationAndConsumable", "VisionNotchOn96DWP", "VisionStoreNotch")
        At(app, "A3", "VisionSetCurrentDeckLocationAndConsumable", "VisionNotchOn384", "VisionStoreNotch", "VisionHeight", "VisionStoreHeight")
        At(app, "A4", "VisionSetCurrentDeckLocationAndConsumable", "VisionNotchOn4Well", "VisionStoreNotch")
        At(app, "B4", "VisionSetCurrentDeckLocationAndConsumable", "VisionNotchOn12Well", "VisionStoreNotch")
        At(app, "A0", "VisionSetCurrentDeckLocationAndConsumable", "VisionTips", "VisionStoreTips")
        At(app, "A1", "VisionSetCurrentDeckLocationAndConsumable", "VisionSunkenDeckA1", "VisionStoreSunkenDeck")
        At(app, "C1", "VisionSetCurrentDeckLocationAndConsumable", "VisionSunkenDeckC1", "VisionStoreSunkenDeck")
    End Sub

    ''' <summary>
    ''' Closes what the next call opens: each diagnosis with OK, then OKToProceedForm with reply,
    ''' keeping in told the diagnoses' text and then the form's list.
    ''' </summary>
    Private Shared Sub Answer(told As List(Of String), reply As String)
        ' Of Form matches any visible form, since the diagnosis dialogs and OKToProceedForm are of
        ' different types. This is why the host turns off parallel tests.
        WhenShown(Of Form)(Sub(f)
                               If TypeOf f Is OKToProceedForm Then
                                   told.AddRange(FindAll(Of ListBox)(f).Single().Items.Cast(Of String)())
                                   Click(f, reply)
                               Else
                                   ' A diagnosis dialog has exactly one Label, which holds its
                                   ' text.
                                   told.Add(FindAll(Of Label)(f).Single().Text)
                                   Click(f, "OK")
                                   ' After OK closes a diagnosis, a new handler waits for the next
                                   ' dialog. The chain ends at OKToProceedForm, whose branch
                                   ' registers no further handler.
                                   Answer(told, reply)
                               End If
                           End Sub)
    End Sub

    Private Shared Function LogLines() As String()
        ' Tests note the line count before acting and skip that many lines afterwards, so earlier
        ' entries don't count; a missing file counts as no lines.
        Return If(File.Exists(CVisionExecutor.LogFile), File.ReadAllLines(CVisionExecutor.LogFile), {})
    End Function

    Private Shared Function GlobalText(app As Maestro, name As String) As String
        ' Globals are compared as text, such as "True" or "0".
        Return CStr(app.GetGlobalVariableValue(name))
    End Function

    <Fact>
    Public Sub MatchingSceneRunsEveryCheckClean()
        Dim before As Integer = LogLines().Length
        Dim app As Maestro = Session(Matching)
        Assert.Equal("0", GlobalText(app, "g_VisionInSimMode"))
        ' B3 has no consumable in Deck, so the flag is False, and no error is raised. B2 holds
        ' DeepWell96 and gives True with category "Deep Well".
        At(app, "B3", "VisionSetCurrentDeckLocationAndConsumable")
        Assert.Equal("False", GlobalText(app, "g_VisionOKToProceed_SingleLocation"))
        At(app, "B2", "VisionSetCurrentDeckLocationAndConsumable")
        Assert.Equal("True", GlobalText(app, "g_VisionOKToProceed_SingleLocation"))
        Assert.Equal("Deep Well", GlobalText(app, "g_VisionConsumableCategory"))

        CheckDeck(app)
        Dim logged() As String = LogLines().Skip(before).ToArray()
        ' CheckDeck makes 12 At calls containing 13 store macros, because A3 stores both notch and
        ' height. Each store logs one line, and for this scene every line ends in OK.
        Assert.Equal(13, logged.Length)
        Assert.All(logged, Sub(l) Assert.EndsWith(vbTab & "OK", l))
        ' Fields are tab separated. The A2 Rec line lists the four block positions, with the
        ' expected and seen consumables in the same order.
        Assert.Contains(vbTab & "Rec at A2|B2|A3|B3: expected BioRad96PCR|DeepWell96|Greiner384 with lid|empty, seen BioRad96PCR|DeepWell96|Greiner384 with lid|empty" & vbTab, logged(0))

        Run(app, "run VisionCheckIfOkToProceed")
        Assert.Equal("False", GlobalText(app, "g_ApplicationAborted"))
        At(app, "A2", "VisionOKToProceed_CheckSingleLocation")
        Assert.Equal("True", GlobalText(app, "g_VisionOKToProceed_SingleLocation"))
        Assert.Equal("False", GlobalText(app, "g_VisionSingleLocation_HasRiser"))
        Assert.Equal(5, Camera.Of(app).Brightness)
        At(app, "B2", "VisionOKToProceed_CheckSingleLocation")
        ' B2, unlike A2, is reported as having a riser.
        Assert.Equal("True", GlobalText(app, "g_VisionSingleLocation_HasRiser"))

        ' Nothing stored yet (0): the reading is kept; then it is averaged with what is stored.
        Run(app, "run VisionDoLightingEval A2")
        ' The four light readings are averaged per value: (100+110+120+130)/4 = 115, then 125 and
        ' 135. The raw readings go to the Quads global.
        Assert.Equal("115,125,135", GlobalText(app, "g_VisionLighting_A2"))
        Assert.Equal("100,110,120 110,120,130 120,130,140 130,140,150", GlobalText(app, "g_VisionLighting_A2Quads"))
        Run(app, "global g_VisionLighting_A2 = 105,125,145", "run VisionDoLightingEval A2")
        ' The stored 105,125,145 averaged with the reading 115,125,135 gives (105+115)/2 = 110,
        ' then 125, then (145+135)/2 = 140.
        Assert.Equal("110,125,140", GlobalText(app, "g_VisionLighting_A2"))
        Assert.Empty(app.Errors)

        Run(app, "run VisionRelease", "run VisionTips")
        Assert.False(Camera.Of(app).Connected)
        ' After VisionRelease the camera is disconnected, so VisionTips reports error 6 instead of
        ' detecting.
        Assert.Equal({"6 Error in VisionTips(): The camera is not connected."}, app.Errors)
    End Sub

    <Fact>
    Public Sub FaultySceneIsDiagnosedAndTheOperatorAsked()
        Dim before As Integer = LogLines().Length
        Dim app As Maestro = Session(Faulty)
        CheckDeck(app)
        ' The three faults in Faulty make four stores log ERROR.
        Assert.Equal(4, LogLines().Skip(before).Count(Function(l) l.EndsWith(vbTab & "ERROR")))

        Dim told As New List(Of String)
        ' Answer is registered before the run because the dialogs open during
        ' VisionCheckIfOkToProceed; Abort on the final form sets g_ApplicationAborted.
        Answer(told, "Abort")
        Run(app, "run VisionCheckIfOkToProceed")
        Assert.Equal("True", GlobalText(app, "g_ApplicationAborted"))
        Assert.Equal(8, told.Count)
        Assert.Equal("Wrong consumable or lid in the block at A2:" & vbCrLf & "B2: expected DeepWell96, seen BioRad96PCR", told(0))
        Assert.Equal("Turned 96-well plate at A2: expected the notch at corner ul, seen at lr.", told(1))
        Assert.Equal("Turned plate at B2: expected the notch at corner ur, seen at ul.", told(2))
        Assert.Equal("Wrong stack at A3: expected 2 stacked, seen 1.", told(3))
        Assert.Equal("Height at A3: expected 2, seen 1", told(7))

        told.Clear()
        Answer(told, "Proceed")
        Run(app, "run VisionCheckIfOkToProceed")
        Assert.Equal("False", GlobalText(app, "g_ApplicationAborted"))
        ' The same 8 entries come back with either reply, since the reply only picks the final
        ' form's button.
        Assert.Equal(8, told.Count)

        ' Only the Rec result of the location's block counts: A2's notch does not, B2's plate does.
        At(app, "A2", "VisionOKToProceed_CheckSingleLocation")
        Assert.Equal("True", GlobalText(app, "g_VisionOKToProceed_SingleLocation"))
        At(app, "B2", "VisionOKToProceed_CheckSingleLocation")
        Assert.Equal("False", GlobalText(app, "g_VisionOKToProceed_SingleLocation"))
        Assert.Empty(app.Errors)
    End Sub

    <Fact>
    Public Sub TipsSunkenDeckAndLidAreChecked()
        ' On top of Matching, these lines make A0 lack tips, put a tip box at B1 where the deck
        ' expects nothing, and drop A3's lid.
        Dim app As Maestro = Session(Matching.Concat({"scene A0 consumable=TipBox150ul tips=no", "scene B1 consumable=TipBox150ul",
                                                      "scene A3 consumable=Greiner384 stack=2"}).ToArray())
        At(app, "A0", "VisionSetCurrentDeckLocationAndConsumable", "VisionTips", "VisionStoreTips")
        At(app, "A1", "VisionSetCurrentDeckLocationAndConsumable", "VisionSunkenDeckA1", "VisionStoreSunkenDeck")
        At(app, "A2", "VisionRecA2", "VisionStoreRec")

        Dim told As New List(Of String)
        Answer(told, "Proceed")
        Run(app, "run VisionCheckIfOkToProceed")
        ' Only three checks ran, so the first three texts are their diagnoses, in the order their
        ' stores ran.
        Assert.Equal({"The tip box at A0 lacks tips.",
                      "Wrong consumable on the sunken deck at A1:" & vbCrLf & "B1: expected empty, seen TipBox150ul",
                      "Wrong consumable or lid in the block at A2:" & vbCrLf & "A3: expected Greiner384 with lid, seen Greiner384"}, told.Take(3))
        ' A3 sits in the A2 block, whose Rec found the lid missing, so its single-location check
        ' fails.
        At(app, "A3", "VisionOKToProceed_CheckSingleLocation")
        Assert.Equal("False", GlobalText(app, "g_VisionOKToProceed_SingleLocation"))

        ' A location outside the deck is an error, and clears the single-location flag too.
        At(app, "E9", "VisionSetCurrentDeckLocationAndConsumable")
        Assert.Equal("False", GlobalText(app, "g_VisionOKToProceed_SingleLocation"))
        Assert.Equal({"18 Error in VisionSetCurrentDeckLocationAndConsumable(): Deck Consumables dictionary is not properly initialized."}, app.Errors)
    End Sub

    <Fact>
    Public Sub SimulationSeesWhatIsExpected()
        Dim before As Integer = LogLines().Length
        ' The SimulationMode property sets g_VisionInSimMode to 1. With the faulty scene nothing
        ' is diagnosed, lighting reads 128 per value, and with g_VisionLogToDatabase False no log
        ' line is written.
        Dim app As Maestro = Session({"property SimulationMode = True", "global g_VisionLogToDatabase = False"}.Concat(Faulty).ToArray())
        Assert.Equal("1", GlobalText(app, "g_VisionInSimMode"))
        CheckDeck(app)
        ' No Answer handler is registered, as the test expects the check to raise no dialog.
        Run(app, "run VisionCheckIfOkToProceed", "run VisionDoLightingEval A2", "run VisionRelease")
        Assert.Equal("False", GlobalText(app, "g_ApplicationAborted"))
        Assert.Equal("128,128,128", GlobalText(app, "g_VisionLighting_A2"))
        Assert.False(Camera.Of(app).Connected)
        Assert.Equal(before, LogLines().Length)
        Assert.Empty(app.Errors)
    End Sub
End Class
