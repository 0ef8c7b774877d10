Imports System.Drawing
Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

''' <summary>
''' Each test builds a Maestro from protocol lines and registers a handler with WhenShown before the
''' Run that opens a dialog. Inside that handler it checks the dialog's text and visible buttons,
''' then clicks a button to close it. After Run it checks the globals the macro left behind. Dialogs
''' that stay open after Run returns are reached with Shown and OnFormThread instead.
''' </summary>
Public Class DialogTests
    ''' <summary>The visible form of type T that another thread shows, waited for up to 10 s.</summary>
    Private Shared Function Shown(Of T As Form)() As T
        ' The test thread is blocked with 50 ms sleeps over 200 tries instead of using a timer, so
        ' this thread pumps no messages while it waits; it suits forms whose thread is not the
        ' test thread.
        For i As Integer = 1 To 200
            ' Hidden or disposed forms of the same type are passed over, so one left over from an
            ' earlier test is not taken as the new dialog.
            Dim form As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso Not f.IsDisposed)
            If form IsNot Nothing Then Return form
            Threading.Thread.Sleep(50)
        Next
        ' Failing here with the type name keeps a missing dialog from turning into a null
        ' reference further on.
        Throw New TimeoutException(GetType(T).Name & " was not shown.")
    End Function

    ''' <summary>Runs action on the thread of form and returns its result.</summary>
    Private Shared Function OnFormThread(Of R)(form As Form, action As Func(Of R)) As R
        ' Control.Invoke runs the delegate on the thread that owns the form's handle and blocks
        ' until it returns. Its result comes back as Object, so it is cast back to R.
        Return CType(form.Invoke(action), R)
    End Function

    ''' <summary>
    ''' Button texts come in FindAll's order, which lists each child's descendants before the child
    ''' itself and follows the Controls collections, so the expected arrays in the tests depend on
    ''' that order. A button's Visible is only true while it and all its parents are shown, so this
    ''' is read on a shown form.
    ''' </summary>
    Private Shared Function Visible(f As Form) As String()
        Return FindAll(Of Button)(f).Where(Function(b) b.Visible).Select(Function(b) b.Text).ToArray()
    End Function

    ''' <summary>A screen folder with pages 10 and 2 (widths 30 and 20), so page order must be numeric.</summary>
    Private Shared Function MakeScreens() As String
        ' A new GUID in "N" form names the folder, so each call gets its own files in the temp
        ' directory.
        Dim root As String = Path.Combine(Path.GetTempPath(), "screens-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "Deck1"))
        ' Page 10 is written first, and "Picture10" also sorts before "Picture2" in ordinal text
        ' order, so a dialog that shows page 2 first is sorting by the number.
        For Each n As Integer In {10, 2}
            ' The width is n + 10: page 2's image is 12 pixels wide and page 10's is 20, which is
            ' how AssertPage tells the pages apart.
            Using bmp As New Bitmap(n + 10, 10)
                bmp.Save(Path.Combine(root, "Deck1", "Picture" & n & ".jpg"), Imaging.ImageFormat.Jpeg)
            End Using
            ' The text "Page n" is what AssertPage looks for in a label of the dialog.
            File.WriteAllText(Path.Combine(root, "Deck1", "Text" & n & ".txt"), "Page " & n)
        Next
        Return root
    End Function

    ''' <summary>
    ''' Single throws unless there is exactly one PictureBox. For n = 2 its image must be 12 wide,
    ''' and a label must read exactly "Page 2", so "Page 10" cannot match it.
    ''' </summary>
    Private Shared Sub AssertPage(f As Form, n As Integer)
        Assert.Equal(n + 10, FindAll(Of PictureBox)(f).Single().Image.Width)
        Assert.Contains(FindAll(Of Label)(f), Function(l) l.Text = "Page " & n)
    End Sub

    <Fact>
    Public Sub WorkbookSummaryShowsPathAndParameters()
        ' Each name becomes a global g_SENSE_<name> holding v_<name>, so every value is distinct
        ' and the summary text can be searched for the first and last of them.
        Dim names As String() = {"AssayID", "NumberOfSampleColumns", "NumberOfSamples", "AreBeadsWashedString", "UseOilForSealingString",
            "IsRNAInputBelow10ngString", "LibrarySizeOptionString", "AvailableVolume_MB", "AvailableVolume_HYB", "AvailableVolume_RTST_1",
            "AvailableVolume_RTST_2", "AvailableVolume_RTE1", "AvailableVolume_SE_1", "AvailableVolume_SE_2", "AvailableVolume_Bar_1",
            "AvailableVolume_Bar_2", "AvailableVolume_PE", "AvailableVolume_EtOH", "AvailableVolume_BC", "AvailableVolume_DPB",
            "AvailableVolume_PS", "AvailableVolume_EB", "AvailableVolume_BW"}
        Dim app = NewMaestro(names.Select(Function(n) "global g_SENSE_" & n & " = v_" & n).
                             Concat({"global g_ExcelWorkBook = /tmp/run/Sense.xls", "global g_ApplicationAborted = False", "application TruSeq"}).ToArray())
        ' The handler is registered before Run, since it has to find and close the dialog while
        ' that Run call is still in progress.
        WhenShown(Of LEXdlg_Work_dialog)(Sub(f)
                                             Assert.Equal("TruSeq", f.Text)
                                             Assert.Contains("Reading Workbook", f.LEXrtb_workDlg_Textpane_Upper.Text)
                                             Dim lower As String = f.LEXrtb_workDlg_Textpane_Lower.Text
                                             Assert.Contains("/tmp/run/Sense.xls", lower)
                                             Assert.Contains("v_AssayID", lower)
                                             Assert.Contains("v_AvailableVolume_BW", lower)
                                             ' Cancel and Continue are the only visible buttons,
                                             ' listed in FindAll's order.
                                             Assert.Equal({"Cancel", "Continue"}, Visible(f))
                                             Click(f, "Continue")
                                         End Sub)
        Run(app, "run LEX_ShowDialogWorkbookSummary")
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub PermanentDisplayIsUpdatedFromTheMacroThreadAndClosed()
        ' The local's value at creation becomes the upper text of the display; the value set later
        ' becomes the lower text.
        Dim app = NewMaestro("global g_ApplicationAborted = False", "local l_text_to_display = Washing beads")
        ' The display is up when the macro returns, so the update can follow at once. It comes from
        ' this thread, so it must be passed to the dialog's thread.
        Dim check As Boolean = Control.CheckForIllegalCrossThreadCalls
        ' With the flag set, any access to a control from a thread other than its owner's throws
        ' InvalidOperationException. The flag is process-wide, so the saved value is put back
        ' right after the call.
        Control.CheckForIllegalCrossThreadCalls = True
        ' The three lines run in one Run call: show the display, change the local, then send the
        ' new text to the lower pane.
        Run(app, "run LEX_ShowPermanentDisplayWithSingleLineText", "local l_text_to_display = Step 2 of 5", "run LEX_UpdateLowerDialogBoxWithText")
        Control.CheckForIllegalCrossThreadCalls = check
        ' Single fails if more than one visible work dialog is open, so earlier tests must have
        ' closed theirs.
        Dim f = Application.OpenForms.OfType(Of LEXdlg_Work_dialog)().Single(Function(w) w.Visible)
        ' The form belongs to another thread, so its controls are read through OnFormThread; Trim
        ' drops whitespace around the rich text.
        Assert.Equal("Washing beads", OnFormThread(f, Function() f.LEXrtb_workDlg_Textpane_Upper.Text.Trim()))
        ' A permanent display shows no buttons at all.
        Assert.Empty(OnFormThread(f, Function() Visible(f)))
        Assert.Contains("Step 2 of 5", OnFormThread(f, Function() f.LEXrtb_workDlg_Textpane_Lower.Text))
        Run(app, "run LEX_ClosePermanentDisplay")
        ' Closing happens on the dialog's own thread, so the test waits up to 100 × 50 ms = 5 s
        ' for the form to be disposed before asserting it.
        For i As Integer = 1 To 100
            If f.IsDisposed Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.True(f.IsDisposed)
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub InitialDialogShowsPhaseAndRelease()
        Dim app = NewMaestro("global g_ApplicationAborted = False")
        Dim focused As String = Nothing
        WhenShown(Of LEXdlg_Initial_dialog)(Sub(f)
                                                Assert.Equal("Release V2 2015-04-06a", f.lbl_ReleaseID.Text)
                                                Assert.Contains(FindAll(Of Label)(f), Function(l) l.Text = "Phase 1: PrePCR")
                                                ' ActiveControl is read before the click, so it
                                                ' records the control that had focus when the dialog
                                                ' came up.
                                                focused = f.ActiveControl.Text
                                                Click(f, "Continue")
                                            End Sub)
        Run(app, "run LEX_ShowInitialDialog")
        ' Enter presses the focused button.
        Assert.Equal("Continue", focused)
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub ClosingDialogsAndCancelOfSingleLineTextAborts()
        Dim app = NewMaestro("global g_ApplicationAborted = False", "local l_text_to_display = Check tips")
        ' Both closing macros show the same DONE dialog with only Close visible. Only the variant
        ' ending in "Instructions" adds the Phase1 text to the lower pane, which the next check
        ' compares as two booleans.
        For Each macro As String In {"LEX_ShowDialogDone", "LEX_ShowDialogDoneWithFinalInstructions"}
            WhenShown(Of LEXdlg_Work_dialog)(Sub(f)
                                                 Assert.Equal("DONE", f.LEXrtb_workDlg_Textpane_Upper.Text.Trim())
                                                 Assert.Equal(macro.EndsWith("Instructions"), f.LEXrtb_workDlg_Textpane_Lower.Text.Contains("Phase1 is finished"))
                                                 Assert.Equal({"Close"}, Visible(f))
                                                 Click(f, "Close")
                                             End Sub)
            Run(app, "run " & macro)
        Next
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
        ' The single line dialog shows no Cancel button; closing its window cancels it, and the
        ' ABORTED dialog follows.
        Dim aborted As String = Nothing
        WhenShown(Of LEXdlg_Work_dialog)(Sub(f)
                                             Assert.Equal("Check tips", f.LEXrtb_workDlg_Textpane_Upper.Text.Trim())
                                             Assert.Equal({"Continue"}, Visible(f))
                                             ' The outer timer was disposed before this handler
                                             ' ran, so only this nested one can pick up the
                                             ' ABORTED dialog. It is registered before Close
                                             ' because that dialog opens within the same Run call.
                                             WhenShown(Of LEXdlg_Work_dialog)(Sub(a)
                                                                                  aborted = a.LEXrtb_workDlg_Textpane_Upper.Text.Trim()
                                                                                  Click(a, "Close")
                                                                              End Sub)
                                             ' Closing the window is the way to cancel here, since
                                             ' Continue is the only visible button.
                                             f.Close()
                                         End Sub)
        Run(app, "run LEX_ShowDialogWithSingleLineText")
        Assert.Equal("ABORTED", aborted)
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub PicturePresentationShowsPagesInNumberOrder()
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_ScreenName = Deck1",
                             "global g_ThisApplicationScreensPath = " & MakeScreens())
        WhenShown(Of LEXdlg_Picture_presentation_dialog)(Sub(f)
                                                             ' The first page shown must be 2, then Next moves to
                                                             ' 10.
                                                             AssertPage(f, 2)
                                                             Click(f, "Next")
                                                             AssertPage(f, 10)
                                                             ' Page 10 is the last of the two pages, so Next is
                                                             ' disabled there.
                                                             Assert.False(FindAll(Of Button)(f).Single(Function(b) b.Text = "Next").Enabled)
                                                             Click(f, "Continue")
                                                         End Sub)
        Run(app, "run LEX_ShowPicturePresentationDialog")
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub ConfirmationStartConfirmsAndReturnDoesNotAbort()
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_SENSE_StartConfirmed = False", "local l_text_to_display = 24 samples")
        ' START runs first and sets g_SENSE_StartConfirmed True, so the Return pass checks that
        ' Return sets it back to False rather than leaving the earlier value.
        For Each button As String In {"START", "Return"}
            WhenShown(Of LEXdlg_Work_dialog)(Sub(f)
                                                 Assert.Equal("Confirm START", f.LEXrtb_workDlg_Textpane_Upper.Text.Trim())
                                                 Assert.Contains("24 samples", f.LEXrtb_workDlg_Textpane_Lower.Text)
                                                 ' Return is listed before START, following FindAll's
                                                 ' order.
                                                 Assert.Equal({"Return", "START"}, Visible(f))
                                                 Click(f, button)
                                             End Sub)
            Run(app, "run LEX_ShowConfirmationDialog_StartRun")
            Assert.Equal(button = "START", app.GetGlobalVariableValue("g_SENSE_StartConfirmed"))
        Next
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub SealAndUnsealInstructions()
        Dim app = NewMaestro()
        ' Each entry holds the macro suffix, the text after "Operator Intervention: " in the upper
        ' pane, and a fragment expected in the lower pane.
        For Each c In {({"SealPlate", "Seal Plate at B4", "(B4)"}), ({"UnsealPlate", "Unseal Plate at D2", "(D2)"})}
            WhenShown(Of LEXdlg_Work_dialog)(Sub(f)
                                                 Assert.Equal("Operator Intervention: " & c(1), f.LEXrtb_workDlg_Textpane_Upper.Text.Trim())
                                                 Assert.Contains(c(2), f.LEXrtb_workDlg_Textpane_Lower.Text)
                                                 Assert.Equal({"Continue"}, Visible(f))
                                                 Click(f, "Continue")
                                             End Sub)
            Run(app, "run LEX_ShowInstructionDialog_" & c(0))
        Next
    End Sub

    <Fact>
    Public Sub ShowTimeCountsDownAndSetWaitTimerWaits()
        ' g_IncubationTimer is 2; the timing checks below treat it as seconds.
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_TimerWait = True", "global g_IncubationTimer = 2")
        ' This first SetWaitTimer runs before any countdown exists, and the stopwatch starts only
        ' after it, so its time is not counted.
        Run(app, "run SetWaitTimer")
        Dim watch = Stopwatch.StartNew()
        ' ShowTime returns while the countdown dialog belongs to another thread, so the form is
        ' found by polling with Shown and read through OnFormThread.
        Run(app, "run ShowTime")
        Dim f = Shown(Of LEXdlg_Delay_Time_dialog)()
        Assert.Equal("Time Remaining", OnFormThread(f, Function() f.Text))
        ' Either 00:00:02 or 00:00:01 is accepted, since a second may pass before the label is
        ' read.
        Assert.Contains(FindAll(Of Label)(f), Function(l) l.Text = "00:00:02" OrElse l.Text = "00:00:01")
        Run(app, "run SetWaitTimer")
        ' The second SetWaitTimer waits out the countdown. The lower bound of 1.9 s sits just
        ' under the 2 s timer to allow for timing slack; the upper bound is 6 s.
        Assert.InRange(watch.ElapsedMilliseconds, 1900, 6000)
        ' Afterwards the dialog is hidden, and StopDelay stays False because Stop was never
        ' pressed.
        Assert.False(f.Visible)
        Assert.False(f.StopDelay)
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub ShowTimeWithATimerThatIsNotANumberRaisesAndAborts()
        ' With a timer value that is not a number, ShowTime reports one -9999 error naming the
        ' global and sets g_ApplicationAborted. SetWaitTimer adds no second error, since exactly
        ' one is expected.
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_TimerWait = True", "global g_IncubationTimer = abc",
                             "run ShowTime", "run SetWaitTimer")
        Assert.Equal({"-9999 Maestro::ShowTime:  Unable to retrieve global variable: g_IncubationTimer."}, app.Errors)
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub BeadCaptureTimeWithoutWaitIsStopped()
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_TimerWait = False", "global g_IncubationTimer = 60")
        ' With g_TimerWait False, SetWaitTimer returns while the 60 s countdown is still showing,
        ' which lets the test press Stop.
        Run(app, "run ShowBeadCaptureTime", "run SetWaitTimer")
        Dim f = Shown(Of LEXdlg_Delay_Time_dialog)()
        Assert.Equal("Bead Capture Time Remaining", OnFormThread(f, Function() f.Text))
        ' Click touches controls, so it runs on the form's thread through Invoke.
        f.Invoke(New Action(Sub() Click(f, "Stop")))
        ' Stop hides the form on its own thread; the test polls for up to 5 s before checking.
        For i As Integer = 1 To 100
            If Not f.Visible Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.False(f.Visible)
        Assert.True(f.StopDelay)
    End Sub

    <Fact>
    Public Sub SampleSetupWritesColumnsAndAdaptersOrAborts()
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_ApplicationName = TruSeq",
                             "global g_NumberOfColumnsToProcess = 0", "global g_IsAdapterPreBroadcast = False")
        WhenShown(Of DlgSampleSetup)(Sub(f)
                                         ' There is exactly one NumericUpDown and one CheckBox.
                                         ' The count goes to g_NumberOfColumnsToProcess and the
                                         ' check box to g_IsAdapterPreBroadcast.
                                         FindAll(Of NumericUpDown)(f).Single().Value = 6
                                         FindAll(Of CheckBox)(f).Single().Checked = True
                                         Click(f, "OK")
                                     End Sub)
        Run(app, "run ShowSampleSetupForm")
        Assert.Equal(6, app.GetGlobalVariableValue("g_NumberOfColumnsToProcess"))
        Assert.Equal(True, app.GetGlobalVariableValue("g_IsAdapterPreBroadcast"))
        Assert.Equal(False, app.GetGlobalVariableValue("g_ApplicationAborted"))
        ' Cancel sets g_ApplicationAborted and logs one error. The OK run before it logged none,
        ' since the list holds only this one error.
        WhenShown(Of DlgSampleSetup)(Sub(f) Click(f, "Cancel"))
        Run(app, "run ShowSampleSetupForm")
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
        Assert.Equal({"-9999 ShowSampleSetupForm: User Aborted"}, app.Errors)
    End Sub

    <Fact>
    Public Sub StartScreenNamesApplicationAndAbortAborts()
        ' g_ApplicationName starts empty. The macro fills it from the application line, and the
        ' screen's label shows that name.
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_ApplicationName = ", "application TruSeq Demo")
        Dim focused As String = Nothing
        For Each button As String In {"Start", "Abort"}
            WhenShown(Of frmDeckSetup)(Sub(f)
                                           Assert.Contains(FindAll(Of Label)(f), Function(l) l.Text = "TruSeq Demo")
                                           focused = f.ActiveControl.Text
                                           Click(f, button)
                                       End Sub)
            Run(app, "run InitialApplicatiomImageSetup")
            Assert.Equal("TruSeq Demo", app.GetGlobalVariableValue("g_ApplicationName"))
            Assert.Equal(button = "Abort", app.GetGlobalVariableValue("g_ApplicationAborted"))
        Next
        ' Only the Abort pass adds an error; the Start pass adds none.
        Assert.Equal({"-9999 Startup Screen: User has Aborted"}, app.Errors)
        ' focused holds the value from the last pass, so Start had the focus even in the pass
        ' where Abort was clicked.
        Assert.Equal("Start", focused)
    End Sub

    <Fact>
    Public Sub UserScreenShowsPagesAndAbortAborts()
        Dim app = NewMaestro("global g_ApplicationAborted = False", "global g_IsSunkenDeckNGS = False", "global g_ApplicationName = TruSeq",
                             "global g_ScreenName = Deck1", "global g_ThisApplicationScreensPath = " & MakeScreens())
        Dim focused As String = Nothing
        For Each button As String In {"Continue", "Abort"}
            WhenShown(Of frmDeckSetupScreen)(Sub(f)
                                                 Assert.Equal("TruSeq", f.Text)
                                                 focused = f.ActiveControl.Text
                                                 AssertPage(f, 2)
                                                 ' Next followed by Previous must return to page 2,
                                                 ' which checks paging in both directions.
                                                 Click(f, "Next")
                                                 Click(f, "Previous")
                                                 AssertPage(f, 2)
                                                 Click(f, button)
                                             End Sub)
            Run(app, "run ShowUserScreen")
            Assert.Equal(button = "Abort", app.GetGlobalVariableValue("g_ApplicationAborted"))
        Next
        ' Unlike the start screen, Abort here records no error.
        Assert.Empty(app.Errors)
        Assert.Equal("Continue", focused)
        ' A screen without a folder is an error that aborts.
        Run(app, "global g_ApplicationAborted = False", "global g_ScreenName = Missing", "run ShowUserScreen")
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
        Assert.Single(app.Errors)
    End Sub
End Class
