Imports CaliperLifeSciences.VSTA.MaestroMacroHost
Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

''' <summary>The deck layout and arithmetic macros, through Maestro joined to the host stand-in.</summary>
Public Class DeckLayoutTests
    ''' <summary>
    ''' Renders MainLayout as space-separated "location=consumable/plate" pairs sorted by location,
    ''' so an emptied layout compares equal to "" and the order in which deck lines were given does
    ''' not matter.
    ''' </summary>
    Private Shared Function Layout(app As Maestro) As String
        Return String.Join(" ", app.Layouts("MainLayout").OrderBy(Function(e) e.Key).Select(
                           Function(e) e.Key & "=" & e.Value.Consumable.ConsumableName & "/" & e.Value.PlateName))
    End Function

    ''' <summary>
    ''' Puts A1, B2 and A0 on MainLayout, with the text after each comma as the plate name, and
    ''' points the layout macros at B2 of MainLayout with DeepWell96 and Beads as the replacement.
    ''' </summary>
    Private Shared Function WithLayout() As Maestro
        Return NewMaestro("deck MainLayout A1 = TipBox150ul, Tips", "deck MainLayout B2 = BioRad96PCR, Samples",
                          "deck MainLayout A0 = TipBox150ul, Spare", "param p_DeckLayout = MainLayout", "param p_DeckID = B2",
                          "param p_NewConsumableName = DeepWell96", "param p_PlateName = Beads")
    End Function

    <Fact>
    Public Sub UpdateConsumableOnDeckReplacesClearsAndKeepsUnknown()
        Dim app As Maestro = WithLayout()
        Run(app, "run UpdateConsumableOnDeck")
        Assert.Equal("A0=TipBox150ul/Spare A1=TipBox150ul/Tips B2=DeepWell96/Beads", Layout(app))
        Run(app, "param p_NewConsumableName = NoSuchPlate", "run UpdateConsumableOnDeck")
        Assert.Equal("A0=TipBox150ul/Spare A1=TipBox150ul/Tips B2=DeepWell96/Beads", Layout(app))
        ' The value after '=' is empty here, which is the case that removes the location rather
        ' than looking a name up.
        Run(app, "param p_NewConsumableName = ", "run UpdateConsumableOnDeck")
        Assert.Equal("A0=TipBox150ul/Spare A1=TipBox150ul/Tips", Layout(app))
        Assert.Empty(app.Errors)
        ' p_NewConsumableName is set back to a real name so that the single error comes from
        ' OtherLayout not existing, not from the consumable.
        Run(app, "param p_DeckLayout = OtherLayout", "param p_NewConsumableName = DeepWell96", "run UpdateConsumableOnDeck")
        Assert.Contains("Unable to change decklayout", Assert.Single(app.Errors))
    End Sub

    <Fact>
    Public Sub RemoveDeckMaterialFromLayoutEmptiesThePosition()
        Dim app As Maestro = WithLayout()
        ' Removing twice shows that emptying an already empty location changes nothing else in the
        ' layout.
        Run(app, "run RemoveDeckMaterialFromLayout", "run RemoveDeckMaterialFromLayout")
        Assert.Equal("A0=TipBox150ul/Spare A1=TipBox150ul/Tips", Layout(app))
        ' After removal the location also has no deck variable id.
        Assert.Equal("", app.GetDeckVarIDAtLocation("B2", "MainLayout"))
    End Sub

    <Fact>
    Public Sub ResetDeckLayoutRestoresTheFirstSnapshotOfRowsOneUp()
        Dim app As Maestro = WithLayout()
        Run(app, "run SaveDeckLayout", "run UpdateConsumableOnDeck", "run SaveDeckLayout", "run RemoveDeckMaterialFromLayout",
            "param p_DeckID = A1", "run RemoveDeckMaterialFromLayout", "param p_DeckID = A0", "run RemoveDeckMaterialFromLayout")
        Assert.Equal("", Layout(app))
        ' Snapshots were saved before and after B2 became DeepWell96. Reset brings back
        ' BioRad96PCR, so the first snapshot wins. A0 is not restored, and plate names come back
        ' as "PlateName" plus the location instead of Tips and Samples.
        Run(app, "run ResetDeckLayout")
        Assert.Equal("A1=TipBox150ul/PlateNameA1 B2=BioRad96PCR/PlateNameB2", Layout(app))
        Assert.Empty(app.Errors)
    End Sub

    <Fact>
    Public Sub GetDeckIDByDeckNumberUsesFivePositionsALetter()
        ' l_DeckID is declared before the run, as the macro writes its answer there. With five
        ' positions a letter, 12 is the second position of the third letter: C2.
        Dim app As Maestro = NewMaestro("local l_DeckNumber = 12", "local l_DeckID =", "run GetDeckIDByDeckNumber")
        Assert.Equal("C2", app.GetLocalVariableValue("l_DeckID"))
        ' Expected SCICLONE ids: 5 ends A (A5), 10 ends B (B5), 16 starts D (D1), and 0 gives A5
        ' just as 5 does. ZEPHYR expects four a letter, so 8 is B4 and 9 is C1.
        Dim ids = {5, 10, 16, 0}.Select(Function(n) app.LookUpDeckNumberID(n, Maestro.PlatformType.SCICLONE))
        Assert.Equal({"A5", "B5", "D1", "A5"}, ids)
        Assert.Equal({"B4", "C1"}, {8, 9}.Select(Function(n) app.LookUpDeckNumberID(n, Maestro.PlatformType.ZEPHYR)))
    End Sub

    <Fact>
    Public Sub ComputeTransferCyclesSplitsIntoAtMost150()
        Dim app As Maestro = NewMaestro("local l_TotalAspirateVol = 300", "local l_TransCycles =", "local l_TransVolPerCycle =")
        Dim results As New List(Of String)
        ' Results are "cycles x volume per cycle". The expected counts fit one more than the whole
        ' 150s in the total: 300 gives 3 of 100, 299 gives 2 of 150, and 0 gives 1 of 0.
        For Each total As String In {"300", "299", "0"}
            Run(app, "local l_TotalAspirateVol = " & total, "run ComputeTransferCycles")
            results.Add(app.GetLocalVariableValue("l_TransCycles") & "x" & app.GetLocalVariableValue("l_TransVolPerCycle"))
        Next
        Assert.Equal({"3x100", "2x150", "1x0"}, results)
        ' A total that is not a number logs exactly one error, and Run does not throw.
        Run(app, "local l_TotalAspirateVol = lots", "run ComputeTransferCycles")
        Assert.Contains("Unable to compute number of transfer cycles", Assert.Single(app.Errors))
    End Sub

    <Fact>
    Public Sub GetRowColOffsetFor384WellPlateSpreadsOverOddColumns()
        ' The expected values fit 2n - 1 (4 gives 7, 12 gives 23), while 13 is left unchanged.
        Dim app As Maestro = NewMaestro("local l_Column = 4", "run GetRowColOffsetFor384WellPlate")
        Assert.Equal(7, app.GetLocalVariableValue("l_Column"))
        Run(app, "local l_Column = 12", "run GetRowColOffsetFor384WellPlate")
        Assert.Equal(23, app.GetLocalVariableValue("l_Column"))
        Run(app, "local l_Column = 13", "run GetRowColOffsetFor384WellPlate")
        Assert.Equal(13, app.GetLocalVariableValue("l_Column"))
    End Sub

    <Fact>
    Public Sub ConvertEntryPointToBooleanTakesOnlyTrue()
        ' Only the text True counts: the padded " True " gives True, and "yes" gives False.
        Dim app As Maestro = NewMaestro("local l_IsEntryPoint =", "param p_NGSMain_IsEntryPoint =  True ", "run ConvertEntryPointToBoolean")
        Assert.Equal(True, app.GetLocalVariableValue("l_IsEntryPoint"))
        Run(app, "param p_NGSMain_IsEntryPoint = yes", "run ConvertEntryPointToBoolean")
        Assert.Equal(False, app.GetLocalVariableValue("l_IsEntryPoint"))
        ' With no parameter at all, a local seeded with True is overwritten with False rather than
        ' left alone.
        app.Parameters.Clear()
        app.SetLocalVariableValue("l_IsEntryPoint", True)
        Run(app, "run ConvertEntryPointToBoolean")
        Assert.Equal(False, app.GetLocalVariableValue("l_IsEntryPoint"))
        ' With Locals cleared the target local itself is gone, the only case here that logs an
        ' error.
        app.Locals.Clear()
        Run(app, "run ConvertEntryPointToBoolean")
        Assert.Contains("'l_IsEntryPoint' in main method is not defined", Assert.Single(app.Errors))
    End Sub

    <Fact>
    Public Sub NGS_TellAlarmManagerToUsePopupsShowsLaterErrors()
        Dim app As Maestro = NewMaestro("run NGS_TellAlarmManagerToUsePopups")
        Assert.Equal(Application.eAlarmManagerMode.ShowPopup, app.AlarmManagerMode)
        ' After the mode switch an error shows a popup Form. The handler is registered before the
        ' failing run so that the box gets closed, and the error is still logged once.
        WhenShown(Of Form)(Sub(box) box.Close())
        Run(app, "local l_TotalAspirateVol = lots", "local l_TransCycles =", "run ComputeTransferCycles")
        Assert.Single(app.Errors)
    End Sub
End Class
