Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

''' <summary>Deck population per major step, the host layout it fills and the confirmation screen.</summary>
Public Class DeckTests
    ''' <summary>A Maestro with two major steps initialized, at major step 1.</summary>
    Private Shared Function Initialized(ParamArray lines() As String) As Maestro
        ' Two named major steps, step 1 current, and the vision globals preset before
        ' InitializeDeckData; any extra lines run after it.
        Dim app As Maestro = NewMaestro("global g_NumberOfMajorSteps = 2", "global g_StepName1 = Library Prep", "global g_StepName2 = Cleanup",
                                        "global g_ApplicationName = TruSeq", "global g_MajorStep = 1", "global g_VisionDeckLocation = A0",
                                        "global g_VisionNumStackedConsumables = -1", "run InitializeDeckData")
        Run(app, lines)
        Return app
    End Function

    ''' <summary>
    ''' Selects step and location, runs the vision macro and returns g_VisionNumStackedConsumables.
    ''' When the macro fails the global keeps its previous value, so the result can come from an
    ''' earlier call.
    ''' </summary>
    Private Shared Function Stacked(app As Maestro, majorStep As Integer, location As String) As Object
        Run(app, "global g_MajorStep = " & majorStep, "global g_VisionDeckLocation = " & location, "run VisionGetNumStackedConsumablesAtLocation")
        Return app.GetGlobalVariableValue("g_VisionNumStackedConsumables")
    End Function

    ''' <summary>
    ''' Each entry as "location:consumable,plate,description,stacked", sorted by location.
    ''' </summary>
    Private Shared Function Layout(app As Maestro, name As String) As String()
        Return app.Layouts(name).OrderBy(Function(e) e.Key).Select(Function(e) e.Key & ":" & e.Value.Consumable.ConsumableName & "," & e.Value.PlateName & "," & e.Value.Description & "," & e.Value.NumStacked).ToArray()
    End Function

    <Fact>
    Public Sub InitializeDeckData_MakesEveryLocationOfEveryStepEmpty()
        ' Populate arguments are location, consumable, location type, stack count and a True/False
        ' flag. D5 of step 1 gets 2 stacked so that re-initializing has something to clear.
        Dim app As Maestro = Initialized("run PopulateDeckLocation D5,BioRad96PCR,Magnet,2,False")
        ' InitializeDeckData also hands this Maestro to the DeckConfirmation module through its
        ' shared _maestro field.
        Assert.Same(app, DeckConfirmation.MainModule._maestro)
        Assert.Equal(2, Stacked(app, 1, "D5"))
        Run(app, "run InitializeDeckData")
        Assert.Equal(0, Stacked(app, 1, "D5"))
        Assert.Equal(0, Stacked(app, 2, "A0"))
        Assert.Empty(app.Errors)
        ' Step 3 is past g_NumberOfMajorSteps = 2. The read logs one error numbered 27, and its
        ' returned value is not checked.
        Stacked(app, 3, "A0")
        Assert.StartsWith("27 ", Assert.Single(app.Errors))
    End Sub

    <Fact>
    Public Sub PopulateDeckLocation_FillsTheLocationOfTheCurrentStep()
        ' Lower-case b2 and padded consumable and type fields are accepted, and the entry is
        ' stored under B2 for step 2 only.
        Dim app As Maestro = Initialized("global g_MajorStep = 2", "run PopulateDeckLocation b2,BioRad96PCR , magnetWithSpacer ,3,True")
        Assert.Empty(app.Errors)
        Assert.Equal(3, Stacked(app, 2, "B2"))
        ' Step 1's B2 is still 0 from initialization.
        Assert.Equal(0, Stacked(app, 1, "B2"))
    End Sub

    <Fact>
    Public Sub PopulateDeckLocation_RaisesItsErrors()
        Dim app As Maestro = NewMaestro("global g_MajorStep = 1")
        ' Without InitializeDeckData, Populate both throws out of Run and logs an error naming
        ' InitializeDeckData.
        Assert.ThrowsAny(Of Exception)(Sub() Run(app, "run PopulateDeckLocation B2,BioRad96PCR,Magnet,1,False"))
        Assert.Contains("InitializeDeckData", Assert.Single(app.Errors))

        app = Initialized()
        ' A bad location is reported, then the population has no such location.
        For Each bad As String In {"Z9", "B2 ", "B 2"}
            app.Errors.Clear()
            Assert.ThrowsAny(Of Exception)(Sub() Run(app, "run PopulateDeckLocation " & bad & ",BioRad96PCR,Magnet,1,False"))
            Assert.Contains("is not a valid Deck Location", Assert.Single(app.Errors))
        Next

        app.Errors.Clear()
        ' An unknown location type is only logged, as error 1 of LookupLocationType, and Run does
        ' not throw.
        Run(app, "run PopulateDeckLocation A2,BioRad96PCR,Floor,1,False")
        Assert.Equal("1 LookupLocationType(): LocationType 'Floor' is invalid.", Assert.Single(app.Errors))

        app.Errors.Clear()
        ' Consumable names are matched with case, unlike location types, where cpac_reservoir is
        ' stored as CPAC_Reservoir.
        Run(app, "run PopulateDeckLocation A3,biorad96pcr,Magnet,1,False")
        Assert.Contains("Consumable 'biorad96pcr' does not exist", Assert.Single(app.Errors))
    End Sub

    <Fact>
    Public Sub PopulateMaestroDeckForStep_MakesTheLayoutHoldTheStep()
        Dim app As Maestro = Initialized("run PopulateDeckLocation A1,TipBox150ul,PlateLocator,3,False",
                                         "run PopulateDeckLocation c3,Reservoir4Well,cpac_reservoir,1,False",
                                         "run PopulateDeckLocation B4,,TipsWasteChute,0,False",
                                         "global g_MajorStep = 2", "run PopulateDeckLocation D4,DeepWell96,CPAC_Deepwell,2,True",
                                         "global g_MajorStep = 1", "deck MainLayout", "deck MainLayout A0 = Greiner384, Old", "deck MainLayout C3 = Greiner384, Old",
                                         "deck MainLayout D5 = Greiner384, Kept", "deck Other", "run PopulateMaestroDeckForStep")
        ' Step 1 fills A1 and C3 and gives B4 no consumable, while MainLayout already held A0, C3
        ' and D5. Afterwards A0 is gone, C3 is replaced and B4 is not added. Each placed entry
        ' gets the plate name "<location> Consumable", the location type as its description and
        ' the step's stack count, while D5 keeps its own entry.
        Assert.Equal({"A1:TipBox150ul,A1 Consumable,PlateLocator,3", "C3:Reservoir4Well,C3 Consumable,CPAC_Reservoir,1", "D5:Greiner384,Kept,,1"}, Layout(app, "MainLayout"))
        ' The placed consumable carries its dimensions from the consumables database, not zeroed
        ' fields.
        Assert.Equal(58.5, app.Layouts("MainLayout")("A1").Consumable.Height)

        ' With an argument the macro fills the named layout Other; without one it fills
        ' MainLayout. Moving to step 2 drops step 1's A1 and C3.
        Run(app, "global g_MajorStep = 2", "run PopulateMaestroDeckForStep", "run PopulateMaestroDeckForStep Other")
        ' D5 is never cleared, as the macro's summary says.
        Assert.Equal({"D4:DeepWell96,D4 Consumable,CPAC_Deepwell,2", "D5:Greiner384,Kept,,1"}, Layout(app, "MainLayout"))
        ' Other started empty from the bare deck line, so it holds only step 2's D4.
        Assert.Equal({"D4:DeepWell96,D4 Consumable,CPAC_Deepwell,2"}, Layout(app, "Other"))
        Assert.Empty(app.Errors)
    End Sub

    <Fact>
    Public Sub DisplayDeckConfirmationScreen_ShowsTheStepAndConfirms()
        ' A picture named after step 2 (Cleanup) is written to a fresh temporary folder, which
        ' then becomes g_DeckLayoutFolder.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Using picture As New System.Drawing.Bitmap(20, 10)
            picture.Save(Path.Combine(folder, "Cleanup.jpg"), System.Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim app As Maestro = Initialized("global g_DeckLayoutFolder = " & folder, "global g_ApplicationAborted = False",
                                         "global g_MajorStep = 2", "run PopulateDeckLocation B2,BioRad96PCR,Magnet,2,True")
        ' Filled inside the handler while the form is shown, and asserted only after Run returns.
        Dim rows As String() = Nothing, labels As String() = Nothing, image As Object = Nothing
        ' Registered before the run: it captures the list rows, labels and picture, then clicks
        ' Confirm to close the screen.
        WhenShown(Of DeckConfirmation.frmDeckLayout)(Sub(f)
                                                        rows = FindAll(Of ListView)(f).Single().Items.Cast(Of ListViewItem).Select(Function(i) String.Join(",", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
                                                        labels = FindAll(Of Label)(f).Select(Function(l) l.Text).ToArray()
                                                        image = FindAll(Of PictureBox)(f).Single().Image
                                                        Click(f, "Confirm")
                                                    End Sub)
        Run(app, "run DisplayDeckConfirmationScreen")
        ' 24 rows fit letters A to D with positions 0 to 5 each, which puts B2 at index 8 (six A
        ' rows, then B0 and B1). Empty locations show as Unused with 0 stacked.
        Assert.Equal(24, rows.Length)
        Assert.Equal("A0,,Unused,0,False", rows(0))
        Assert.Equal("B2,BioRad96PCR,Magnet,2,True", rows(8))
        Assert.Contains("Cleanup", labels)
        Assert.NotNull(image)
        ' Confirm leaves g_ApplicationAborted False.
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))

        ' Step 1 has no picture; Abort sets g_ApplicationAborted.
        WhenShown(Of DeckConfirmation.frmDeckLayout)(Sub(f)
                                                        image = FindAll(Of PictureBox)(f).Single().Image
                                                        Click(f, "Abort")
                                                    End Sub)
        ' The folder has no picture for Library Prep, so none is loaded, and Abort sets the flag
        ' to True.
        Run(app, "global g_MajorStep = 1", "run DisplayDeckConfirmationScreen")
        Assert.Null(image)
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
        Assert.Empty(app.Errors)
    End Sub

    <Fact>
    Public Sub VisionGetNumStackedConsumablesAtLocation_ReadsTheCurrentStep()
        Dim app As Maestro = Initialized("run PopulateDeckLocation A1,TipBox150ul,PlateLocator,3,False",
                                         "global g_MajorStep = 2", "run PopulateDeckLocation A1,TipBox150ul,PlateLocator,1,False")
        ' A1 holds 3 in step 1 and 1 in step 2, so the read follows g_MajorStep.
        Assert.Equal(3, Stacked(app, 1, "A1"))
        Assert.Equal(1, Stacked(app, 2, "A1"))
        Assert.Equal(0, Stacked(app, 2, "D5"))
        Assert.Empty(app.Errors)
        ' Lower case is not found, and the variable keeps its value.
        Assert.Equal(0, Stacked(app, 2, "a1"))
        Assert.Contains("27 Error in VisionGetNumStackedConsumablesAtLocation()", Assert.Single(app.Errors))
    End Sub
End Class
