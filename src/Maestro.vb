' Macros the host application calls to run a deck-based instrument protocol. They exchange data
' through the host's global, local and parameter variables rather than through arguments. One
' group keeps the host's named deck layouts matched to a consumables database: it copies each
' database record field by field into a host consumable, and it can snapshot a layout and replay
' it later. Other groups read plate, barcode-index and normalization data from a workbook, show
' modal and background-thread dialogs that set g_ApplicationAborted on cancel, and choose reserved
' tip-box locations by comparing heights against fixed limits. State such as the master consumable
' list, barcode index, deck population and vision dictionaries is loaded lazily or by an earlier
' macro, so later macros depend on the order in which the host calls them.
Imports System.Windows.Forms
Imports System.Timers
Imports System.Threading
Imports System.ComponentModel
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Resources
Imports System.Globalization
Imports System.Object
Imports System.Windows
Imports CaliperLifeSciences.Shared.Consumables
Imports DeckConfirmation


<[Microsoft].VisualStudio.Tools.Applications.Contract.EntryPointAttribute(0)> _
Public NotInheritable Class Maestro
    Inherits CaliperLifeSciences.VSTA.MaestroMacroHost.Application


    ''' <summary>
    ''' Master table of database consumables, filled by Get_All_Consumables.
    ''' PopulateMaestroDeckForStep and GetDeckInfo load it only when it is Nothing, while
    ''' UpdateDeckLayout reloads it on every call. GetMasterConsumable scans it by name, so it must
    ''' be loaded before any lookup; UBound on a Nothing array throws.
    ''' </summary>
    Private m_MasterConsumablesList() As clsConsumable
    Private consumablesAPI As clsConsumablesAPI
    ''' <summary>
    ''' Snapshots saved by SaveDeckLayout, one CDeckLayout per layout name, each holding deck ID to
    ''' deck variable ID pairs. The list is created on the first save and is Nothing until then.
    ''' Each name is stored at most once, because SaveDeckLayout returns early when DeckLayoutExist
    ''' finds the name, so a later save never refreshes an older snapshot.
    ''' </summary>
    Private m_DeckLayoutList As ArrayList
    ''' <summary>
    ''' Sets the grid that SaveDeckLayout scans: SCICLONE gives four letters by five numbers, and
    ''' any other value gives three by four. The field holds its default, ZEPHYR (0), until it is
    ''' assigned.
    ''' </summary>
    Private m_PlatformType As PlatformType
    Private initialDialog As LEXdlg_Initial_dialog
    ''' <summary>
    ''' Shared by every work-dialog macro and by the permanent display thread, which assigns it from
    ''' its own thread. LEX_ShowPermanentDisplay polls it to learn when that dialog is up, and
    ''' LEX_UpdateLowerDialogBoxWithText writes to whichever dialog it last held.
    ''' </summary>
    Private workDialog As LEXdlg_Work_dialog
    Private picturePresentationDialog As LEXdlg_Picture_presentation_dialog
    Private confirmationDialog As LEXdlg_Confirmation_dialog
    ''' <summary>
    ''' Thread running the button-less permanent display. It is Nothing until the first display is
    ''' shown, and each new display replaces the reference after aborting the previous thread.
    ''' </summary>
    Private permanentDisplayThread As Thread = Nothing
    ''' <summary>
    ''' Text copied into the initial dialog's release label.
    ''' </summary>
    Private ReleaseID_String As String = "Release V2 2015-04-06a"
    ''' <summary>
    ''' Plate layouts from the last workbook read that completed without cancel. It stays Nothing
    ''' when the workbook file is missing, which GetColAndRowByReagentColumn treats as a failed
    ''' read.
    ''' </summary>
    Private m_PlateList As List(Of CPlateLayout)
    Private m_Plates As CPlates

    'NGS Specific
    Private m_TimerThread As Thread
    Private m_CAppDBObj As CAppDBData
    ''' <summary>
    ''' Set from g_TimerWait by ShowTime and ShowBeadCaptureTime and read again by SetWaitTimer. The
    ''' countdown thread field above it is replaced by every StartThread call, so only the latest
    ''' countdown can be awaited by Join.
    ''' </summary>
    Private m_WaitTimer As Boolean
    ''' <summary>
    ''' Sunken-deck setting read from g_IsSunkenDeckNGS by ShowUserScreen and ResetTipBoxObject.
    ''' GetNextAvailableTipBoxLocation copies it onto the neighbour entry before that entry's pick
    ''' height is read.
    ''' </summary>
    Private m_IsSunkenDeckNGS As Boolean
    ''' <summary>
    ''' Normalization samples handed over by frmNorm. GetNextNormalizationSample indexes this list
    ''' with a one-based sample number, so sample 1 is element 0.
    ''' </summary>
    Private m_NormalizationList As List(Of CNorm)
    ''' <summary>
    ''' Vision executor created by VisionInit. Any vision macro that runs before VisionInit hits
    ''' Nothing here, and its handler reports the resulting exception with that macro's own error
    ''' number.
    ''' </summary>
    Private _vExec As CVisionExecutor
    ''' <summary>
    ''' Deck IDs of the 2x2 block last checked by a VisionRec macro, in slot order 0 to 3. The
    ''' deck-location helpers and VisionStoreRec read these slots in later calls, so they must still
    ''' hold the block that was recognised.
    ''' </summary>
    Private _loc(4) As String
    Private _currentLayoutName As String
    Private _currentDeckLocation As String
    ''' <summary>
    ''' Expected notch corner: one of ul, ll, ur or lr, taken from the consumable's notch flags by
    ''' VisionSetCurrentDeckLocationAndConsumable only. A consumable with no notch flag set leaves
    ''' the previous value in place.
    ''' </summary>
    Private _currentExpectedNotch As String
    Private _currentExpectedColor As String
    Private _currentExpectedStackHeight As Integer
    ''' <summary>
    ''' Consumable for each deck ID from A0 to D5 in the current vision layout, with Nothing where
    ''' the layout holds no variable. OrchestratePopulatingDict fills it, and only VisionInit
    ''' empties it again.
    ''' </summary>
    Private _allDeckConsumablesDict As Dictionary(Of String, CConsumable)
    Private _currentConsumable As CConsumable
    Private _currentConsumableName As String
    Private _currentConsumableCategory As String
    Private _consumablesManager As CConsumablesManager
    ''' <summary>
    ''' CVisionFeature results handed to every executor store call and scanned by
    ''' VisionCheckIfOkToProceed and VisionOKToProceed_CheckSingleLocation. Results accumulate until
    ''' VisionInit replaces the collection.
    ''' </summary>
    Private _visionFeatureResults As Collection
    Private _brightness As Integer
    Private m_TitleString As String
    ''' <summary>
    ''' Barcode index read from the index sheet. It is Nothing until ReadDNABarcodeIndex runs and
    ''' returns one; the getter macros load it on demand, but GetNextBarcodeIndexID does not.
    ''' </summary>
    Private m_BarcodeIndex As CIndex
    ''' <summary>
    ''' Samples sharing the current barcode index. GetNextBarcodeIndexID rebuilds this list, and
    ''' GetSampleInfoForIndexLoopCounter reads it by zero-based position. m_SourceWellID holds the
    ''' source well of the last sample added.
    ''' </summary>
    Private m_SampleListForThisIndex As List(Of CSample)
    Private m_SourceWellID As String
    ''' <summary>
    ''' Tip-box entries keyed by deck ID, covering rows 0 to 5 for letters A to D.
    ''' UpdateDeckProperties builds it when it is empty, and ResetTipBoxObject clears it. A pick
    ''' entry found to be empty is removed, so the list can shrink during a run.
    ''' </summary>
    Private m_DeckInfoList As Dictionary(Of String, CDeckInfo)
    ''' <summary>
    ''' Deck ID chosen by the last tip-box search. UpdateMaestroVariables reads this field rather
    ''' than its own deck argument.
    ''' </summary>
    Private m_PickDeckID As String
    ''' <summary>
    ''' Entry of the tip box in use, so the next search starts from it instead of from
    ''' g_SpareTipBoxIndexHolderLocation. It is set to Nothing when no reserved box remains.
    ''' </summary>
    Private m_CurDeckInfo As CDeckInfo
    ''' <summary>
    ''' Copy of A1's taught coordinate. GenerateDeckList uses it for any location whose taught Z is
    ''' 0, and it survives ResetTipBoxObject.
    ''' </summary>
    Private m_TaughtCoordinateOnColumn0 As CCoordinate
    Private m_MainLayout As String

    ''' <summary>
    ''' Deck contents per major step. InitializeDeckData creates it and PopulateDeckLocation fills
    ''' it, and the deck population, confirmation screen and vision macros all index it by
    ''' g_MajorStep.
    ''' </summary>
    Private m_DeckPopulation As CDeckPopulation

    ''' <summary>
    ''' Selects the numbering scheme in LookUpDeckNumberID and the grid size in SaveDeckLayout.
    ''' </summary>
    Public Enum PlatformType
        ZEPHYR = 0
        SCICLONE = 1
    End Enum
    ''' <summary>
    ''' LookupLocationType maps a name equal to a member, compared case-insensitively, onto that
    ''' member; the numeric values are the enum's own.
    ''' </summary>
    Public Enum eLocationType
        Unused = 0
        PlateLocator = 1
        RecessedPosition = 2
        CPAC_Microplate96 = 3
        CPAC_Microplate384 = 4
        CPAC_Reservoir = 5
        CPAC_Deepwell = 6
        CPAC_Unused = 7
        Magnet = 8
        MagnetWithSpacer = 9
        Shaker96 = 10
        Shaker384 = 11
        ShakerUnused = 12
        TipsWasteChute = 13
    End Enum

    Public Enum HEAD_POSITION_TYPE
        RGRIPPER = 0
        LGRIPPER = 1
        GANTRY = 2
    End Enum

    ''' <summary>
    ''' Turns a one-based deck number into a letter-number deck ID. ZEPHYR has four positions per
    ''' letter and any other platform five. The remainder picks the number, with a remainder of 0
    ''' meaning the last position, and the range picks the letter. ZEPHYR 7 gives 7 Mod 4 = 3, and 7
    ''' is at most 8, so B3. SCICLONE 12 gives 12 Mod 5 = 2 in the 11 to 15 range, so C2. Every
    ''' ZEPHYR number past 8 gets C, and every other number past 15 gets D.
    ''' </summary>
    Public Function LookUpDeckNumberID(deckNum As Integer, myPlatForm As PlatformType) As String
        Dim ret As String = String.Empty
        Dim num As Integer = 5
        Dim modnum As Integer
        If myPlatForm = PlatformType.ZEPHYR Then
            num = 4
        End If
        modnum = deckNum Mod num
        If myPlatForm = PlatformType.ZEPHYR Then
            If modnum = 0 Then
                modnum = 4
            End If
            If deckNum <= num Then
                ret = "A" & modnum
            ElseIf deckNum <= 8 Then
                ret = "B" & modnum
            Else
                ret = "C" & modnum
            End If
        Else
            If modnum = 0 Then
                modnum = 5
            End If
            If deckNum <= num Then
                ret = "A" & modnum
            ElseIf deckNum <= 10 Then
                ret = "B" & modnum
            ElseIf deckNum <= 15 Then
                ret = "C" & modnum
            Else
                ret = "D" & modnum
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Macro form of UpdateDeckLayout, reading layout, consumable name, plate name and deck ID from
    ''' parameters. An empty layout name ends it with no change. A plate name or consumable name
    ''' that is blank after trimming clears the position instead of placing anything. Because
    ''' deckNumberID is a String, the String overload of UpdateDeckLayout is the one called.
    ''' </summary>
    Public Sub UpdateConsumableOnDeck()

        Dim newConsumableID As String
        Dim newConsumableName As String
        Dim targetPlateName As String
        Dim deckNumberID As String
        Dim targetLayoutName As String

        Try

            targetLayoutName = CStr(GetParameterVariableValue("p_DeckLayout"))
            newConsumableName = CStr(GetParameterVariableValue("p_NewConsumableName"))
            targetPlateName = CStr(GetParameterVariableValue("p_PlateName"))
            deckNumberID = CStr(GetParameterVariableValue("p_DeckID"))

            If targetLayoutName.Equals(String.Empty) Then
                Exit Try
            End If

            If targetPlateName.Trim.Equals(String.Empty) Or newConsumableName.Trim.Equals(String.Empty) Then
                RemoveDeckMaterialFromLayout(deckNumberID, targetLayoutName)
            Else
                UpdateDeckLayout(targetLayoutName, newConsumableName, deckNumberID, targetPlateName)
            End If


        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "UpdateConsumableOnDeck", _
            "Unable to update deck to use new consumable. Please check to make sure all input parameters are valid.")
            Exit Try
        End Try
    End Sub

    ''' <summary>
    ''' Macro that clears one deck position. The layout comes from p_DeckLayout and the deck ID from
    ''' p_DeckID, and the private overload forwards them to RemoveDeckMaterial.
    ''' </summary>
    Public Sub RemoveDeckMaterialFromLayout()
        Dim deckNumberID As String = String.Empty
        Dim myPlatForm As PlatformType = PlatformType.SCICLONE
        Dim num As Integer
        Dim HasFourDecks As Boolean
        Dim targetLayoutName As String

        targetLayoutName = CStr(GetParameterVariableValue("p_DeckLayout"))
        deckNumberID = CStr(GetParameterVariableValue("p_DeckID"))
        RemoveDeckMaterialFromLayout(deckNumberID, targetLayoutName)
    End Sub

    Private Sub RemoveDeckMaterialFromLayout(ByVal deckID As String, ByVal targetLayoutName As String)
        RemoveDeckMaterial(deckID, targetLayoutName)
    End Sub

    ''' <summary>
    ''' Restores a layout from the snapshot that SaveDeckLayout took. For the first saved layout
    ''' whose name equals p_DeckLayout, each stored pair goes back through UpdateDeckLayout: the
    ''' saved value becomes the consumable name, and "PlateName" plus the deck ID becomes the plate
    ''' name, so deck B3 is named PlateNameB3. With no name match nothing changes. With no snapshot
    ''' at all, the For Each over a Nothing list throws, and the handler reports it.
    ''' </summary>
    Public Sub ResetDeckLayout()

        Dim deckNumberID As String = String.Empty
        Dim layoutName As String = String.Empty
        Dim deckLayoutCounter As String = "A"
        Dim num As Integer
        Dim plateName As String = String.Empty
        Dim keyplateName As String = String.Empty
        Dim layout As New CDeckLayout()
        Dim DeckIDPairs As New Dictionary(Of String, String)

        Dim currDeckID As String
        Dim currPlateName As String

        Dim targetLayoutName As String = "PlateName"

        Dim oldLayoutName As String = CStr(GetParameterVariableValue("p_DeckLayout"))

        Try

            For Each layout In m_DeckLayoutList
                layoutName = layout.DeckLayoutName
                DeckIDPairs = layout.DeckLayoutDictionary
                If oldLayoutName.Equals(layoutName) Then
                    For Each entry As KeyValuePair(Of String, String) In DeckIDPairs
                        currDeckID = entry.Key
                        currPlateName = entry.Value
                        targetLayoutName = "PlateName" & currDeckID
                        Call UpdateDeckLayout(layoutName, currPlateName, currDeckID, targetLayoutName)

                    Next
                    ' Snapshot names are unique in the list, so the search stops at the first
                    ' match.
                    Exit For
                End If
            Next
        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "ResetDeckLayout", _
            "Unable to reset deck layout for deck: " & oldLayoutName)
        End Try
    End Sub



    ''' <summary>
    ''' Records which deck variable sits at each position of the layout named by p_DeckLayout, so
    ''' ResetDeckLayout can restore it later. It scans A1 to C4 (12 IDs) by default, or A1 to D5 (20
    ''' IDs) on SCICLONE, and keeps only the IDs whose variable is not empty. A name that is already
    ''' saved is left exactly as it was first saved.
    ''' </summary>
    Public Sub SaveDeckLayout()

        Dim deckNumberID As String = String.Empty
        Dim layoutName As String = String.Empty
        Dim deckLayoutName As String
        Dim deckLayoutCounter As String = "A"
        Dim i As Integer
        Dim j As Integer
        Dim num As Integer
        Dim HasFourDecks As Boolean
        Dim newDeckID As String
        Dim Columns As Integer = 3
        Dim Rows As Integer = 4
        Dim layout As New CDeckLayout()
        Dim DeckIDPairs As New Dictionary(Of String, String)

        Dim targetLayoutName As String

        targetLayoutName = CStr(GetParameterVariableValue("p_DeckLayout"))
        Dim result As Boolean = DeckLayoutExist(targetLayoutName)
        If result = True Then
            Exit Sub
        End If

        If m_PlatformType = PlatformType.SCICLONE Then
            Columns = 4
            Rows = 5
        End If

        ' i selects the letter, 1 to A through 4 to D, and j the position number, so i = 2 and j =
        ' 3 build B3.
        For i = 1 To Columns
            If i = 1 Then
                deckLayoutCounter = "A"
            ElseIf i = 2 Then
                deckLayoutCounter = "B"
            ElseIf i = 3 Then
                deckLayoutCounter = "C"
            ElseIf i = 4 Then
                deckLayoutCounter = "D"
            End If
            For j = 1 To Rows
                newDeckID = deckLayoutCounter & j
                deckLayoutName = GetDeckVarIDAtLocation(newDeckID, targetLayoutName)
                If Not deckLayoutName.Equals(String.Empty) Then
                    DeckIDPairs.Add(newDeckID, deckLayoutName)
                End If
            Next
        Next
        layout.DeckLayoutName = targetLayoutName
        layout.DeckLayoutDictionary = DeckIDPairs
        If m_DeckLayoutList Is Nothing Then
            m_DeckLayoutList = New ArrayList()
        End If

        m_DeckLayoutList.Add(layout)

    End Sub

    ''' <summary>
    ''' Integer overload: converts the deck number with SCICLONE numbering, so 7 becomes B2, and
    ''' then hands the deck ID to the String overload.
    ''' </summary>
    Private Sub UpdateDeckLayout(ByVal targetLayoutName As String, ByVal newConsumable As String, _
                                 ByVal deckNumber As Integer, ByVal plateName As String)

        Dim deckNumberID As String = String.Empty
        Dim myPlatForm As PlatformType = PlatformType.SCICLONE


        deckNumberID = LookUpDeckNumberID(deckNumber, myPlatForm)
        Call UpdateDeckLayout(targetLayoutName, newConsumable, deckNumberID, plateName)
    End Sub

    ''' <summary>
    ''' Replaces whatever stands at deckID in the named layout with a new host consumable copied
    ''' from the database entry named newConsumable. The master list is reloaded on every call. The
    ''' position is cleared only after the name is found, so an unknown name leaves the position
    ''' untouched and raises no error. Unlike PopulateMaestroDeckForStep, this copy leaves out
    ''' colour and notch fields.
    ''' </summary>
    Private Sub UpdateDeckLayout(ByVal targetLayoutName As String, ByVal newConsumable As String, _
                                 ByVal deckID As String, ByVal plateName As String)

        Dim deckNumberID As String = String.Empty
        Dim layoutName As String = String.Empty
        Dim deckLayoutName As String
        Dim newDeckID As String
        Dim layout As New CDeckLayout()
        Dim DeckIDPairs As New List(Of CDeckLayout)
        Dim dict As New Dictionary(Of String, String)
        Dim NewMaestroConsumable As clsConsumable
        Dim deckplate As CaliperLifeSciences.VSTA.MaestroMacroHost.clsConsumable
        Dim targetPlateName As String = String.Empty

        Dim dVdH As Integer
        Dim UpdateSuccessful As Boolean
        Dim myPlatForm As PlatformType = PlatformType.SCICLONE
        'check to see if we are updating the existing deck position or not
        'but we do not know which deck this deference belongs to 

        Try
            UpdateSuccessful = False
            If Not targetLayoutName Is String.Empty And Not newConsumable Is String.Empty And Not deckID Is String.Empty Then
                consumablesAPI = New clsConsumablesAPI
                consumablesAPI.Get_All_Consumables(m_MasterConsumablesList)

                NewMaestroConsumable = GetMasterConsumable(newConsumable)
                If Not NewMaestroConsumable Is Nothing Then
                    ' Check to see if the current consumable was already removed or not
                    RemoveDeckMaterial(deckID, targetLayoutName)
                    ' NewConsumable() creates the host-side object, and every field below is
                    ' copied one by one from the database record onto it.
                    deckplate = Me.NewConsumable()
                    deckplate.ConsumableID = NewMaestroConsumable.ConsumableID
                    deckplate.BottomShape = NewMaestroConsumable.BottomShape
                    deckplate.Category = NewMaestroConsumable.Category
                    deckplate.ColumnOffset = NewMaestroConsumable.ColumnOffset
                    deckplate.ColumnPitch = NewMaestroConsumable.ColumnPitch
                    deckplate.Columns = NewMaestroConsumable.Columns
                    deckplate.ConsumableDescription = NewMaestroConsumable.ConsumableDescription
                    deckplate.ConsumableName = NewMaestroConsumable.ConsumableName
                    deckplate.Density = NewMaestroConsumable.Density
                    deckplate.Height = NewMaestroConsumable.Height
                    deckplate.InsideLength = NewMaestroConsumable.InsideLength
                    deckplate.InsideWidth = NewMaestroConsumable.InsideWidth
                    deckplate.Length = NewMaestroConsumable.Length
                    deckplate.Manufacturer = NewMaestroConsumable.Manufacturer
                    deckplate.RowOffset = NewMaestroConsumable.RowOffset
                    deckplate.RowPitch = NewMaestroConsumable.RowPitch
                    deckplate.Rows = NewMaestroConsumable.Rows
                    deckplate.T2StackingHeight = NewMaestroConsumable.T2StackingHeight
                    deckplate.T2StackingOffset = NewMaestroConsumable.T2StackingOffset
                    deckplate.TopHeight = NewMaestroConsumable.TopHeight
                    deckplate.TopLength = NewMaestroConsumable.TopLength
                    deckplate.TopWidth = NewMaestroConsumable.TopWidth
                    deckplate.WellsDepth = NewMaestroConsumable.WellsDepth
                    deckplate.WellsDiameter = NewMaestroConsumable.WellsDiameter
                    deckplate.WellShape = NewMaestroConsumable.WellShape
                    deckplate.Width = NewMaestroConsumable.Width
                    dVdH = Convert.ToInt32(Convert.ToDecimal(NewMaestroConsumable.dVdH))

                    ' The copy is placed under plateName in the named layout, and the local
                    ' reference is dropped right after.
                    AddDeckMaterialToNamedLayout(deckID, deckplate, plateName, targetLayoutName)

                    deckplate = Nothing

                End If

            Else
                RaiseErrorFromVSTA(-9998, "UpdateDeckLayout", "Unable to find decklayout = " & _
                targetLayoutName & "AND/OR consumable = " & newConsumable & " . Please check to make sure the consumable exists in the database")

            End If

        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "UpdateDeckLayout", "Unable to change decklayout. Error Message: " & _
                If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ex.Message))

        End Try
    End Sub

    ''' <summary>
    ''' Exact-match linear search of the saved snapshots; it returns False when nothing has been
    ''' saved yet.
    ''' </summary>
    Private Function DeckLayoutExist(ByVal layoutName As String) As Boolean
        Dim found As Boolean = False

        If Not m_DeckLayoutList Is Nothing Then
            For Each layout As CDeckLayout In m_DeckLayoutList
                If layout.DeckLayoutName = layoutName Then
                    found = True
                    Exit For
                End If
            Next
        End If
        Return found
    End Function

    ''' <summary>
    ''' Returns the entry in m_MasterConsumablesList whose ConsumableName equals Name, or Nothing.
    ''' The loop does not stop at a match, so when names repeat within its range the last match is
    ''' returned.
    ''' </summary>
    Public Function GetMasterConsumable(ByRef Name As String) As clsConsumable
        Dim i As Short
        Dim consumable As clsConsumable = Nothing

        For i = 1 To UBound(m_MasterConsumablesList) - 1
            If m_MasterConsumablesList(i).ConsumableName = Name Then
                consumable = m_MasterConsumablesList(i)
            End If
        Next i
        GetMasterConsumable = consumable
    End Function

    ''' <summary>
    ''' Rebuilds the named host layout for one major step from m_DeckPopulation. Every position in
    ''' the step except D5 is cleared first. Each position that names a consumable then gets a copy
    ''' of its database record, including colour and notch flags, with its display name, description
    ''' and stack count. A name missing from the database throws with no handler here, so the caller
    ''' receives the exception after the earlier positions have already been changed.
    ''' </summary>
    Public Sub PopulateMaestroDeckForStep(ByVal MajorStep As Integer, ByVal LayoutName As String)
        Dim NewMaestroConsumable As CaliperLifeSciences.VSTA.MaestroMacroHost.clsConsumable
        Dim masterConsumable As clsConsumable
        ' if the consumable info has not been read in. read it in
        If consumablesAPI Is Nothing Then
            ' The API object and master list are created once and reused by every later step.
            consumablesAPI = New clsConsumablesAPI
        End If

        If m_MasterConsumablesList Is Nothing Then
            consumablesAPI.Get_All_Consumables(m_MasterConsumablesList)
        End If

        ' DeckList must already hold this step, so InitializeDeckData and the PopulateDeckLocation
        ' calls for the step have to run first.
        For Each kvp As KeyValuePair(Of Integer, CDeckLocation) In m_DeckPopulation.DeckList(MajorStep).DeckLayoutList

            ' D5 is never cleared here, so its current material stays in place when this step
            ' names no consumable for it.
            If kvp.Value.DeckPosition <> "D5" Then
                ' check to see if the position had a plate before and remove it
                RemoveDeckMaterial(kvp.Value.DeckPosition, LayoutName)

            End If
            If Not kvp.Value.ConsumableName = String.Empty Then
                'Determine Consumable information
                masterConsumable = Me.GetMasterConsumable(kvp.Value.ConsumableName)
                If Not masterConsumable Is Nothing Then
                    NewMaestroConsumable = NewConsumable()
                    NewMaestroConsumable.ConsumableID = masterConsumable.ConsumableID
                    NewMaestroConsumable.BottomShape = masterConsumable.BottomShape
                    NewMaestroConsumable.Category = masterConsumable.Category
                    NewMaestroConsumable.ColumnOffset = masterConsumable.ColumnOffset
                    NewMaestroConsumable.ColumnPitch = masterConsumable.ColumnPitch
                    NewMaestroConsumable.Columns = masterConsumable.Columns
                    NewMaestroConsumable.ConsumableDescription = masterConsumable.ConsumableDescription
                    NewMaestroConsumable.ConsumableName = masterConsumable.ConsumableName
                    NewMaestroConsumable.Density = masterConsumable.Density
                    NewMaestroConsumable.Height = masterConsumable.Height
                    NewMaestroConsumable.InsideLength = masterConsumable.InsideLength
                    NewMaestroConsumable.InsideWidth = masterConsumable.InsideWidth
                    NewMaestroConsumable.Length = masterConsumable.Length
                    NewMaestroConsumable.Manufacturer = masterConsumable.Manufacturer
                    NewMaestroConsumable.RowOffset = masterConsumable.RowOffset
                    NewMaestroConsumable.RowPitch = masterConsumable.RowPitch
                    NewMaestroConsumable.Rows = masterConsumable.Rows
                    NewMaestroConsumable.T2StackingHeight = masterConsumable.T2StackingHeight
                    NewMaestroConsumable.T2StackingOffset = masterConsumable.T2StackingOffset
                    NewMaestroConsumable.TopHeight = masterConsumable.TopHeight
                    NewMaestroConsumable.TopLength = masterConsumable.TopLength
                    NewMaestroConsumable.TopWidth = masterConsumable.TopWidth
                    NewMaestroConsumable.WellsDepth = masterConsumable.WellsDepth
                    NewMaestroConsumable.WellsDiameter = masterConsumable.WellsDiameter
                    NewMaestroConsumable.WellShape = masterConsumable.WellShape
                    NewMaestroConsumable.Width = masterConsumable.Width

                    NewMaestroConsumable.Color = masterConsumable.Color
                    NewMaestroConsumable.NotchLL = masterConsumable.NotchLL
                    NewMaestroConsumable.NotchLR = masterConsumable.NotchLR
                    NewMaestroConsumable.NotchUL = masterConsumable.NotchUL
                    NewMaestroConsumable.NotchUR = masterConsumable.NotchUR

                    AddDeckMaterialToNamedLayout(kvp.Value.DeckPosition, NewMaestroConsumable, _
                                                 kvp.Value.MaestroConsumableName, LayoutName, _
                                                 kvp.Value.MaestroConsumableDescription, kvp.Value.NumberOfStackedConsumables)


                Else
                    Throw New Exception("Consumable: " & kvp.Value.ConsumableName & _
                                " for deck position " & kvp.Value.DeckPosition & _
                                " does not exist in the Consumables Database.  CDeckPopulation.AddConsumableToMajorStep")
                End If

            End If
        Next



    End Sub


    ''' <summary>
    ''' Compares the upper-cased text with each eLocationType name, so "magnet" gives Magnet (8) and
    ''' "tipswastechute" gives TipsWasteChute (13). Unknown text is reported through
    ''' RaiseErrorFromVSTA; if that call returns, the unassigned result, Unused (0), is returned.
    ''' </summary>
    Public Function LookupLocationType(ByVal LocationType As String) As eLocationType

        Dim returnVal As eLocationType
        Dim UpperString As String

        UpperString = LocationType.ToUpper()

        If UpperString = "Unused".ToUpper() Then
            returnVal = eLocationType.Unused
        ElseIf UpperString = "PlateLocator".ToUpper() Then
            returnVal = eLocationType.PlateLocator
        ElseIf UpperString = "RecessedPosition".ToUpper() Then
            returnVal = eLocationType.RecessedPosition
        ElseIf UpperString = "CPAC_Microplate96".ToUpper() Then
            returnVal = eLocationType.CPAC_Microplate96
        ElseIf UpperString = "CPAC_Microplate384".ToUpper() Then
            returnVal = eLocationType.CPAC_Microplate384
        ElseIf UpperString = "CPAC_Reservoir".ToUpper() Then
            returnVal = eLocationType.CPAC_Reservoir
        ElseIf UpperString = "CPAC_Deepwell".ToUpper() Then
            returnVal = eLocationType.CPAC_Deepwell
        ElseIf UpperString = "CPAC_Unused".ToUpper() Then
            returnVal = eLocationType.CPAC_Unused
        ElseIf UpperString = "Magnet".ToUpper() Then
            returnVal = eLocationType.Magnet
        ElseIf UpperString = "MagnetWithSpacer".ToUpper() Then
            returnVal = eLocationType.MagnetWithSpacer
        ElseIf UpperString = "Shaker96".ToUpper() Then
            returnVal = eLocationType.Shaker96
        ElseIf UpperString = "Shaker384".ToUpper() Then
            returnVal = eLocationType.Shaker384
        ElseIf UpperString = "ShakerUnused".ToUpper() Then
            returnVal = eLocationType.ShakerUnused
        ElseIf UpperString = "TipsWasteChute".ToUpper() Then
            returnVal = eLocationType.TipsWasteChute
        Else
            RaiseErrorFromVSTA(1, "LookupLocationType()", "LocationType '" & LocationType & "' is invalid.")
        End If

        Return returnVal

    End Function
    ''' <summary>
    ''' True only for the 24 IDs A0 to D5. The match is exact, so lower case or surrounding spaces
    ''' fail, which is why PopulateDeckLocation upper-cases the location first.
    ''' </summary>
    Public Function CheckLocation(ByVal Location As String) As Boolean

        Dim retVal As Boolean

        Dim LocationArray() As String = New String() {"A0", "A1", "A2", "A3", "A4", "A5", _
                                                      "B0", "B1", "B2", "B3", "B4", "B5", _
                                                      "C0", "C1", "C2", "C3", "C4", "C5", _
                                                      "D0", "D1", "D2", "D3", "D4", "D5"}

        retVal = False

        For Each SingleLocation As String In LocationArray
            If SingleLocation = Location Then
                retVal = True
            End If
        Next

        Return retVal

    End Function

    ' The following variables and procedures in the initialization section are currently not used.
    ' This macro actually never ends because it is terminated by Maestro.
    Private Sub IH_Initialize()

    End Sub
    ''' <summary>
    ''' Shows a modal summary of the workbook path and of the g_SENSE globals that
    ''' LEX_ReadSENSEWorkbook filled. Both panes of the work dialog receive RTF, and the dialog has
    ''' Continue and Cancel buttons. Cancel goes through CheckDialogResult, which flags the abort
    ''' and shows the ABORTED dialog.
    ''' </summary>
    Public Sub LEX_ShowDialogWorkbookSummary()

        workDialog = New LEXdlg_Work_dialog(Me)

        workDialog.ContinueButtonVisibility = True
        workDialog.CancelButtonVisibility = True
        workDialog.ContinueButtonText = "Continue"

        ' Backslashes are doubled because RTF reads a single backslash as the start of a control
        ' word, which would swallow parts of the path.
        Dim WorkbookPath As String = Path.GetFullPath(Path.Combine(Environment.GetFolderPath( _
                                                                   Environment.SpecialFolder.CommonApplicationData), _
                                                                   CStr(Me.GetGlobalVariableValue("g_ExcelWorkBook")))) _
                                                                   .Replace("\", "\\")

        ' RTF header and colour table: \cf1 is black and \cf2 is the 0,30,150 blue used for
        ' values. BeginUpperText opens a group that EndText closes, so every pane string must sit
        ' between the two.
        Dim BeginUpperText As String = "{\rtf1 " & _
        "  {\colortbl;\red0\green0\blue0;\red0\green30\blue150;}" & _
        " \fs24 \line "
        Dim EndText As String = "} "
        Dim UpperText As String = "{\pard \qc \b \fs50 \cf1 \qc Reading Workbook ...\par}"

        Dim LowerText As String = "{\b \fs20 Details from Workbook file:} " & _
        "\line \line {\pard\fs18\li1000 \ri1000 \cf2 \b " & WorkbookPath & " \par} \line "
        ' \tx1000, \tx5000 and \tx6000 set tab stops in twips, which line the variable names and
        ' their values up in columns. Each following line appends one global's name and its
        ' current value as text.
        Dim LowerText_Details As String = "{\b \fs20 \tab Parameters:} " & _
        "\line {\pard\fs18\tx1000\tx5000\tx6000"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AssayID \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AssayID") & " \line }"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_NumberOfSampleColumns \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_NumberOfSampleColumns") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_NumberOfSamples \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_NumberOfSamples") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AreBeadsWashedString \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AreBeadsWashedString") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_UseOilForSealingString \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_UseOilForSealingString") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_IsRNAInputBelow10ngString \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_IsRNAInputBelow10ngString") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_LibrarySizeOptionString \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_LibrarySizeOptionString") & "}"

        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_MB \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_MB") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_HYB \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_HYB") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_RTST_1 \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_RTST_1") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_RTST_2 \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_RTST_2") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_RTE1 \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_RTE1") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_SE_1\tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_SE_1") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_SE_2 \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_SE_2") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_Bar_1 \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_Bar_1") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_Bar_2 \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_Bar_2") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_PE \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_PE") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_EtOH \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_EtOH") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_BC \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_BC") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_DPB \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_DPB") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_PS \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_PS") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_EB \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_EB") & "}"
        LowerText_Details = LowerText_Details & "\line \tab g_SENSE_AvailableVolume_BW \tab {\cf2 \b " & Me.GetGlobalVariableValue("g_SENSE_AvailableVolume_BW") & "}"

        LowerText_Details = LowerText_Details & "\par}"

        workDialog.LEXrtb_workDlg_Textpane_Upper.Rtf = BeginUpperText & UpperText & EndText
        workDialog.LEXrtb_workDlg_Textpane_Lower.Rtf = BeginUpperText & LowerText & LowerText_Details & EndText

        workDialog.ShowDialog()
        Call CheckDialogResult(workDialog)

        workDialog.Dispose()

    End Sub


    ''' <summary>
    ''' Reads l_text_to_display and shows it in the button-less background display. The call returns
    ''' as soon as the dialog is up, so the protocol continues while the text stays on screen.
    ''' </summary>
    Public Sub LEX_ShowPermanentDisplayWithSingleLineText()
        Dim text As String = CStr(Me.GetLocalVariableValue("l_text_to_display"))
        Call LEX_ShowPermanentDisplay(text)
    End Sub

    '   This method is not to be called as a VSTA macro.
    Public Sub LEX_ClosePermanentDisplay()
        ' Thread.Abort raises ThreadAbortException in the display thread, which ends its modal
        ' loop. workDialog is cleared so that later updates no longer reach that dialog.
        If permanentDisplayThread IsNot Nothing Then
            permanentDisplayThread.Abort()
            workDialog = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any earlier permanent display is closed first, so at most one runs. It shows no buttons and
    ''' stays up until LEX_ClosePermanentDisplay aborts its thread. As a background thread it does
    ''' not keep the process alive. It returns once the dialog is shown and its thread owns its window
    ''' (InvokeRequired; under Mono, Visible and Created turn True before that), so the next macro
    ''' finds it.
    ''' </summary>
    Private Sub LEX_ShowPermanentDisplay(ByVal text As String)
        Call LEX_ClosePermanentDisplay()
        permanentDisplayThread = New Thread(AddressOf LEX_ShowDialogWithSingleLineTextFromObject)
        permanentDisplayThread.IsBackground = True 'makes the thread a background thread - daemon thread
        workDialog = Nothing
        permanentDisplayThread.Start(text)
        ' The IsAlive test ends the wait if the thread dies before its dialog appears, so a dialog
        ' that fails to open cannot hang this call.
        Do While permanentDisplayThread.IsAlive AndAlso (workDialog Is Nothing OrElse Not workDialog.Visible OrElse Not workDialog.InvokeRequired)
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Modal start dialog showing the phase title and the release label; Cancel flags the abort.
    ''' </summary>
    Public Sub LEX_ShowInitialDialog()
        initialDialog = New LEXdlg_Initial_dialog("Phase 1: PrePCR")
        initialDialog.lbl_ReleaseID.Text = ReleaseID_String
        initialDialog.ShowDialog()
        Call CheckDialogResult(initialDialog)
        initialDialog.Dispose()
    End Sub

    ''' <summary>
    ''' Shared body of the DONE and ABORTED dialogs, with a single Close button and no Cancel.
    ''' Closing the window with its close box still sets DialogResult to Cancel, which
    ''' CheckDialogResult treats as an abort.
    ''' </summary>
    Private Sub LEX_ShowClosingDialog(ByVal messageUpper As String, ByVal messageLower As String)
        workDialog = New LEXdlg_Work_dialog(Me)
        ' Indicate which buttons should be displayed.
        ' If true then display.  If false then do not display.
        workDialog.ContinueButtonVisibility = True
        ' Cancel button is not necessary
        workDialog.CancelButtonVisibility = False
        ' Change text on Continue button
        workDialog.ContinueButtonText = "Close"
        workDialog.PanelSingleLineText = messageUpper
        workDialog.LowerPanelText = messageLower
        workDialog.ShowDialog()
        Call CheckDialogResult(workDialog)
        workDialog.Dispose()
    End Sub

    Public Sub LEX_ShowDialogDone()
        Call LEX_ShowClosingDialog("DONE", "")
    End Sub

    Public Sub LEX_ShowDialogDoneWithFinalInstructions()
        Call LEX_ShowClosingDialog("DONE", "Phase1 is finished. Take the plate at D2, seal it, and proceed with Phase2:PCR on thermocycler.")
    End Sub

    Public Sub LEX_ShowDialogAborted()
        Call LEX_ShowClosingDialog("ABORTED", "")
    End Sub

    ''' <summary>
    ''' Modal counterpart of the permanent display. It reads the same text variable but shows a
    ''' Continue button and runs on the calling thread.
    ''' </summary>
    Public Sub LEX_ShowDialogWithSingleLineText()
        Dim text As String = CStr(Me.GetLocalVariableValue("l_text_to_display"))
        Call LEX_ShowDialogWithSingleLineTextFromString(text, True)
    End Sub

    ''' <summary>
    ''' Replaces the lower pane of the current work dialog with centred RTF text. A missing or
    ''' disposed dialog makes the call do nothing.
    ''' </summary>
    Public Sub LEX_UpdateLowerDialogBoxWithText()
        Dim text As String = CStr(Me.GetLocalVariableValue("l_text_to_display"))
        Dim formatedText As String = "{\rtf1 \line \line {\pard \fs30 \qc " & text & "\par}}"
        If workDialog IsNot Nothing AndAlso Not workDialog.IsDisposed Then
            workDialog.SetTextOfLowerRTFBox(formatedText)
        End If
    End Sub

    ''' <summary>
    ''' Thread entry point: Thread.Start passes the text as an Object, so it is converted back here.
    ''' The dialog is shown with no Continue button, so it stays up until its thread is aborted.
    ''' </summary>
    Private Sub LEX_ShowDialogWithSingleLineTextFromObject(ByVal data As Object)
        Call LEX_ShowDialogWithSingleLineTextFromString(CStr(data), False)
    End Sub

    ''' <summary>
    ''' Builds and shows a single-line work dialog on the calling thread. The assignment to
    ''' workDialog is what LEX_ShowPermanentDisplay polls for when this runs on the display thread.
    ''' </summary>
    Private Sub LEX_ShowDialogWithSingleLineTextFromString(ByVal text As String, ByVal isContinueButtonVisible As Boolean)
        workDialog = New LEXdlg_Work_dialog(Me)
        ' Indicate which buttons should be displayed.
        ' If true then display.  If false then do not display.
        workDialog.ContinueButtonVisibility = isContinueButtonVisible
        ' Cancel button is not necessary
        workDialog.CancelButtonVisibility = False
        ' Change text on Continue button
        workDialog.ContinueButtonText = "Continue"
        workDialog.PanelSingleLineText = text
        workDialog.ShowDialog()
        Call CheckDialogResult(workDialog)
        workDialog.Dispose()
    End Sub
    ''' <summary>
    ''' Cancel on any dialog passed here sets g_ApplicationAborted to True and then shows the
    ''' ABORTED dialog; any other result does nothing.
    ''' </summary>
    Private Sub CheckDialogResult(ByVal dialog As Form)
        If dialog.DialogResult = DialogResult.Cancel Then
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            Me.LEX_ShowDialogAborted()
        End If
    End Sub

    ''' <summary>
    ''' Modal picture dialog; Cancel flags the abort through CheckDialogResult.
    ''' </summary>
    Public Sub LEX_ShowPicturePresentationDialog()
        picturePresentationDialog = New LEXdlg_Picture_presentation_dialog(Me)
        picturePresentationDialog.ShowDialog()
        Call CheckDialogResult(picturePresentationDialog)
        picturePresentationDialog.Dispose()
    End Sub

    ''' <summary>
    ''' Asks the operator to confirm the start, with l_text_to_display appended to the fixed text.
    ''' Return maps to Cancel, but no abort is flagged here; only g_SENSE_StartConfirmed reports the
    ''' choice.
    ''' </summary>
    Public Sub LEX_ShowConfirmationDialog_StartRun()
        Dim DialogText As String = CStr(Me.GetLocalVariableValue("l_text_to_display"))
        workDialog = New LEXdlg_Work_dialog(Me)
        ' Indicate which buttons should be displayed.
        ' If true then display.  If false then do not display.
        workDialog.ContinueButtonVisibility = True
        ' Cancel button is necessary
        workDialog.CancelButtonVisibility = True
        ' Change text on Start button
        workDialog.ContinueButtonText = "START"
        workDialog.CancelButtonText = "Return"
        workDialog.PanelSingleLineText = "Confirm START"
        workDialog.SetTextOfLowerRTFBox("{\rtf1 \line \line " & _
                            "{\pard \fs30 \qc Press {\b START} to confirm or {\b Return} to show the visual check again. \line \line " & _
                            "The run of the Phase1 will take about 5.5 hours. \line \line " & _
                            DialogText & "\par}}")
        ' Reset before showing, so Return, the close box or any result other than OK leaves the
        ' flag False.
        Call Me.SetGlobalVariableValue("g_SENSE_StartConfirmed", False)
        If workDialog.ShowDialog() = Forms.DialogResult.OK Then
            Call Me.SetGlobalVariableValue("g_SENSE_StartConfirmed", True)
        End If
        workDialog.Dispose()
    End Sub

    ''' <summary>
    ''' Operator pause only: just Continue is shown and the result is never checked, so the method
    ''' always goes on after the dialog closes. The Return caption is set, but the Cancel button
    ''' stays hidden.
    ''' </summary>
    Public Sub LEX_ShowInstructionDialog_SealPlate()

        workDialog = New LEXdlg_Work_dialog(Me)
        ' Indicate which buttons should be displayed.
        ' If true then display.  If false then do not display.
        workDialog.ContinueButtonVisibility = True
        ' Cancel button is not necessary
        workDialog.CancelButtonVisibility = False
        ' Change text on Continue button
        workDialog.ContinueButtonText = "Continue"
        workDialog.CancelButtonText = "Return"
        workDialog.PanelSingleLineText = "Operator Intervention: Seal Plate at B4"
        workDialog.SetTextOfLowerRTFBox("{\rtf1 \line \line " & _
                                        "{\pard \fs30 \qc Take the upper plate at {\b B4}," & _
                                        "\line seal it with film," & _
                                        "\line and place it back to the same position (B4).\line \line " & _
                                        "Then press {\b Continue}.\par}}")
        workDialog.ShowDialog()
        workDialog.Dispose()
    End Sub

    ''' <summary>
    ''' Same pattern as the seal dialog, this time for the plate at D2.
    ''' </summary>
    Public Sub LEX_ShowInstructionDialog_UnsealPlate()

        workDialog = New LEXdlg_Work_dialog(Me)
        ' Indicate which buttons should be displayed.
        ' If true then display.  If false then do not display.
        workDialog.ContinueButtonVisibility = True
        ' Cancel button is not necessary
        workDialog.CancelButtonVisibility = False
        ' Change text on Continue button
        workDialog.ContinueButtonText = "Continue"
        workDialog.CancelButtonText = "Return"
        workDialog.PanelSingleLineText = "Operator Intervention: Unseal Plate at D2"
        workDialog.SetTextOfLowerRTFBox("{\rtf1 \line \line " & _
                                        "{\pard \fs30 \qc Take the plate at {\b D2}," & _
                                        "\line spin it shortly," & _
                                        "\line remove the sealing film," & _
                                        "\line and place the plate back to the same position (D2).\line \line " & _
                                        "Then press {\b Continue}.\par}}")
        workDialog.ShowDialog()
        workDialog.Dispose()
    End Sub


    ''' <summary>
    ''' Reads run settings from fixed cells of the workbook sheet into g_SENSE globals. Each entry
    ''' pairs a global name with a one-based {row, column} pair. Moving a cell in the workbook means
    ''' changing its pair here, and every named global must already be defined, or the write for it
    ''' fails and is reported.
    ''' </summary>
    Public Sub LEX_ReadSENSEWorkbook()
        'this variable holds the coordinates of the variables in the workbook
        'either as cell coordinates or Range name as defined in the workbook
        'These ranges have to be flat values (not formulas)
        Dim cellDefinition As List(Of KeyValuePair(Of String, Integer()))
        Dim WorkbookPath As String = String.Empty
        Dim WorkbookSheet As String = String.Empty

        ' A missing global is reported, and if the error call returns, reading goes on with an
        ' empty path or sheet name.
        Try
            WorkbookPath = IO.Path.Combine(Environment.GetFolderPath( _
                                                          Environment.SpecialFolder.CommonApplicationData), _
                                                          CStr(Me.GetGlobalVariableValue("g_ExcelWorkBook")))
        Catch ex As Exception
            RaiseErrorFromVSTA(1002, "Maestro:ReadSENSEWorkbook", "Global variable g_ExcelWorkBook not defined")
        End Try

        Try
            WorkbookSheet = CStr(Me.GetGlobalVariableValue("g_ExcelWorkSheet"))
        Catch ex As Exception
            RaiseErrorFromVSTA(1003, "Maestro:ReadSENSEWorkbook", "Global variable g_ExcelWorkSheet not defined")
        End Try

        'prepare the list of variables that are expected from the workbook
        cellDefinition = New List(Of KeyValuePair(Of String, Integer()))

        ' g_SENSE_AssayID, for example, comes from row 7, column 7. Most available volumes are
        ' read from row 234, columns 5 to 15, and the rest from column 4 or 14 of other rows.
        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_NumberOfSampleColumns", New Integer() {10, 16}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_NumberOfRowsToProcess", New Integer() {9, 16}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_NumberOfSamples", New Integer() {9, 7}))


        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AssayID", New Integer() {7, 7}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AreBeadsWashedString", New Integer() {10, 7}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_IsRNAInputBelow10ngString", New Integer() {11, 7}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_UseOilForSealingString", New Integer() {12, 7}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_LibrarySizeOptionString", New Integer() {13, 7}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_MB", New Integer() {234, 15}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_HYB", New Integer() {234, 14}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_RTST_1", New Integer() {234, 12}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_RTST_2", New Integer() {234, 11}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_RTE1", New Integer() {234, 10}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_SE_1", New Integer() {234, 9}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_SE_2", New Integer() {234, 8}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_Bar_1", New Integer() {234, 7}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_Bar_2", New Integer() {234, 6}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_PE", New Integer() {234, 5}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_EB", New Integer() {109, 4}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_BW", New Integer() {132, 4}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_EtOH", New Integer() {30, 4}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_DPB", New Integer() {59, 4}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_PS", New Integer() {84, 4}))

        cellDefinition.Add(New KeyValuePair(Of String, Integer())( _
                           "g_SENSE_AvailableVolume_BC", New Integer() {145, 14}))

        Call ReadParametersFromWorkbookToGlobalVariables(WorkbookPath, WorkbookSheet, cellDefinition)

    End Sub


    ''' <summary>
    ''' Reads one value per cellDefinition entry from the named sheet and stores it in the global
    ''' named by the entry's key. Excel is opened and closed inside this call, so nothing stays open
    ''' between calls.
    ''' </summary>
    Private Sub ReadParametersFromWorkbookToGlobalVariables(ByVal workbookFileName As String, _
                                                            ByVal worksheetName As String, _
                                                            ByVal cellDefinition As List(Of KeyValuePair(Of String, Integer())))


        'INPUT:
        '   'workbookFileName': this is the full name of the workbook in which we are going to read the values
        'worksheetName: is the name of the worksheet in the workbook to process
        'cellDefinition: Each element of the list represents one variable to read. 
        '               The key is the name of the global variable
        '               The value is an array of 2 integers, where the first element is the row position
        '               and the second element is the column position of the cell to be read in the worksheet
        'The global variable are defined before the reading of the workbook

        'the order of operation in this method is:
        'start excel application
        'open workbook
        'find worksheet
        'loop through all the cells to read a define the corresponding global variable

        'open the specified workbook
        'cycle through all "tabs" searching for the sheet with a name that matches the g_worksheetName

        'cycle through all the cells
        '   if cell matches on of the strings defined starting at a row position corresponding to the first element (plus offset) of the
        '   value of pair in the key value pair list and in the same column using the second element (plus ofset) of the value array, then
        '   assign the value of the cell to the global variable specified in the key

        Dim oExcel As Object = Nothing
        Dim oBook As Object = Nothing
        Dim oSheets As Object = Nothing
        Dim ci As System.Globalization.CultureInfo

        ' The caller's culture is saved first and restored in Finally, so the thread is left as it
        ' was found even when Excel fails.
        Try
            'Set the current thread culture to EN-US so the decimal separator is "."
            ci = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

            'Create an instance of the Excel application
            oExcel = CreateObject("Excel.Application")

            'Open the workbook specified in the function's argument 
            'in read only mode with update links option = no updates 

            oBook = oExcel.Workbooks.Open(workbookFileName, False, True)

            'make sure the workbook becomes the active workbook (can happen if several workbooks
            'are already open in Excel)
            oBook.Activate()

            'Get the worksheets of the opened workbook
            oSheets = oBook.Sheets

            ' Sheets are numbered from 1 in the Excel object model. If no sheet name matches,
            ' nothing is read and no error is raised.
            For worksheetCounter As Integer = 1 To oSheets.Count

                ' Sheet names are compared case-insensitively, so a sheet named SETUP matches the
                ' name Setup.
                If oSheets(worksheetCounter).Name.ToUpper.Equals(worksheetName.ToUpper) Then
                    'found the sheet of interest: process all, and exit the loop
                    Dim row As Integer
                    Dim column As Integer
                    Dim excelCellSelected As Object
                    For Each kvp As KeyValuePair(Of String, Integer()) In cellDefinition
                        row = kvp.Value(0)
                        column = kvp.Value(1)
                        ' Cells(row, column) is one-based, so {7, 7} reads cell G7.
                        excelCellSelected = oSheets(worksheetCounter).Cells(row, column)
                        'cycle though all the cells 
                        'NOTE: not all may exist. check to see if all have been read
                        Dim value As Object = excelCellSelected.Value
                        ' Each write has its own handler, so an undefined global is reported by
                        ' name. The raw cell value is passed on without conversion.
                        Try
                            Me.SetGlobalVariableValue(kvp.Key, value)
                        Catch ex As Exception
                            RaiseErrorFromVSTA(1002, "Maestro:ReadParametersFromWorkbookToGlobalVariables", _
                                "Global variable '" & kvp.Key & "' not defined, " & ex.Message)
                        End Try
                    Next
                End If
            Next worksheetCounter
        Catch ex As Exception
            RaiseErrorFromVSTA(1001, "Maestro:ReadParametersFromWorkbookToGlobalVariables", _
                   "Problems reading Excel workbook '" & workbookFileName & "': " & ex.Message)
        Finally
            'restore the thread culture
            Threading.Thread.CurrentThread.CurrentCulture = ci

            'Tell the OS that your automation server is shutting down
            If oExcel IsNot Nothing Then oExcel.Quit()

            'Disconnect Visual Basic application from automation server.
            oExcel = Nothing
            oBook = Nothing
            oSheets = Nothing
        End Try

    End Sub


#Region " designer code "
    ' Code generated by the Visual Studio Tools for Applications (VSTA) secure 
    ' storage designer. Do not alter anything in this region. 
    ' Use the designer instead.
    ' The auto-generated code is only needed to provide type information and Intellisense.
    ' To hook into the document event, use the Handles statement at the end of the procedure declaration.
    ' Example: Private Sub Maestro_Startup(ByVal sender as System.Object, ByVal e As System.EventArgs) Handles Me.Startup
    <EditorBrowsable(EditorBrowsableState.Never), _
         DebuggerNonUserCode()> _
    Public Sub New(ByVal initArgs As System.AddIn.Contract.Collections.IRemoteArgumentArrayContract)

        ' Hands the host's start-up arguments to the base application class.
        MyBase.New(initArgs)
    End Sub
    <EditorBrowsable(EditorBrowsableState.Never), _
         DebuggerNonUserCode()> _
    Protected Overrides ReadOnly Property PrimaryCookie() As String
        Get
            Return "TheApplication"
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base class's events of the same name. FinishInitialization and OnShutdown
    ''' below raise these.
    ''' </summary>
    Public Shadows Event Startup As EventHandler
    Public Shadows Event Shutdown As EventHandler

    <EditorBrowsable(EditorBrowsableState.Never), _
         DebuggerNonUserCode()> _
    Protected Overrides Sub OnStartup()

        MyBase.OnStartup()
    End Sub
    <EditorBrowsable(EditorBrowsableState.Never), _
     DebuggerNonUserCode()> _
     Protected Overrides Sub FinishInitialization()

        ' Startup is raised only after base initialization has finished.
        MyBase.FinishInitialization()
        RaiseEvent Startup(Me, System.EventArgs.Empty)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), _
         DebuggerNonUserCode()> _
         Protected Overrides Sub OnShutdown()

        ' Shutdown is raised before the base shutdown runs.
        RaiseEvent Shutdown(Me, System.EventArgs.Empty)
        MyBase.OnShutdown()
    End Sub

    Private Sub Maestro_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup

    End Sub

    Private Sub Maestro_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

    End Sub

#End Region

    ' Any public procedure in the ThisApplication module will 
    ' be displayed as a macro in the Maestro client environment.

    Public Sub ReadExcelSpreadSheet()


        ' Reads the plate-layout sheet named by g_ExcelWorkSheet through CPlates, from the
        ' workbook under the common application data folder. A missing file is skipped silently:
        ' no plates are read and no abort is flagged. After a read, g_ApplicationAborted mirrors
        ' the user's cancel and g_NumberOfColumnsToProcess receives the column count.
        Try
            Dim PlateArrayTable As String
            m_Plates = New CPlates()
            Dim strFileName As String
            strFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _
                    CStr(Me.GetGlobalVariableValue("g_ExcelWorkBook")))
            PlateArrayTable = CStr(Me.GetGlobalVariableValue("g_ExcelWorkSheet"))


            m_Plates.HostWindow = Me.HostWindow
            m_Plates.ExcelWorkBookName = strFileName

            Dim IsShowSimplePlateInfo As Boolean = Convert.ToBoolean(Me.GetGlobalVariableValue("g_IsShowSimplePlateInfo"))
            ' Only an existing file is read; otherwise m_PlateList keeps its earlier value.
            If System.IO.File.Exists(strFileName) = True Then
                m_Plates.ReadPlateLayoutSpreadSheet(strFileName, PlateArrayTable, IsShowSimplePlateInfo)
                ' On cancel the previous plate list is kept, so a cancelled re-read does not empty
                ' it.
                If Not m_Plates.IsCancel Then
                    m_PlateList = m_Plates.PlateList
                End If

                Try
                    Me.SetGlobalVariableValue("g_ApplicationAborted", m_Plates.IsCancel)
                    Me.SetGlobalVariableValue("g_NumberOfColumnsToProcess", m_Plates.NumberOfColumns)

                Catch ex As Exception
                    Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                    RaiseErrorFromVSTA(-9999, "Maestro::ReadExcelSpreadSheet", _
                    " Unable to write to global variables.")
                    Exit Sub

                End Try

            End If

        Catch ex As Exception

            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::ReadExcelSpreadSheet", _
            " Unable to read global variables from excel.")
            Exit Sub

        End Try

    End Sub
    ''' <summary>
    ''' Finds the well to aspirate from for the plate at p_AspirateDeckID, using p_ReagentColumn and
    ''' p_AspirateVolume, and writes l_Row, l_Col and l_AspirateColStart. The plate list is loaded
    ''' on demand. Deck IDs are compared ignoring case and surrounding spaces. Every plate whose ID
    ''' matches is processed, so when IDs repeat the last plate's values remain. A deck ID with no
    ''' matching plate changes nothing and flags nothing.
    ''' </summary>
    Public Sub GetColAndRowByReagentColumn()
        Dim ReagentCol As Integer = 0
        Dim InputVol As Decimal
        Dim RowNum As Integer
        Dim ColNum As Integer
        Dim StartCol As Integer
        Dim ReturnErrorMessage As String = String.Empty
        Dim PlateName As String = String.Empty
        Dim DeckID As String = String.Empty

        ' Loads the plate list on first use. A second Nothing check catches a missing file,
        ' because ReadExcelSpreadSheet skips missing files without an error.
        If m_PlateList Is Nothing Then
            ReadExcelSpreadSheet()
            If m_PlateList Is Nothing Then
                Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                RaiseErrorFromVSTA(-9999, _
                                "Maestro Class in VSTA::GetColAndRowByReagentColumn(): ", _
                                "Unable to read Excel spreadsheet. Make sure the file exists.")
                Exit Sub

            End If

        End If

        If m_PlateList.Count <= 0 Then
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, _
                               "Maestro Class in VSTA::GetColAndRowByReagentColumn(): ", _
                               "No plat layout defined.")
            Exit Sub
        End If

        DeckID = CStr(GetParameterVariableValue("p_AspirateDeckID"))

        If DeckID.Equals(String.Empty) Then
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, _
                               "Maestro Class in VSTA::GetColAndRowByReagentColumn(): ", _
                               "Unable to determine reagent deck ID. Please check your input parameter - p_PlateName.")
            Exit Sub
        End If

        For Each i As CPlateLayout In m_PlateList
            If i.PlateDeckID.ToUpper().Trim.Equals(DeckID.ToUpper.Trim) Then
                ' The reagent column is read and checked only after a plate matches; a value of 0
                ' or less is rejected.
                ReagentCol = Convert.ToInt32(GetParameterVariableValue("p_ReagentColumn"))
                If ReagentCol <= 0 Then
                    RaiseErrorFromVSTA(-9999, _
                                       "Maestro Class in VSTA::GetColAndRowByReagentColumn(): ", _
                                       "Unable to determine reagent name. Please check your input parameter - p_ReagentName.")
                    Exit Sub
                End If

                Try
                    InputVol = Convert.ToDecimal(GetParameterVariableValue("p_AspirateVolume"))
                Catch ex As Exception
                    Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                    RaiseErrorFromVSTA(-9999, _
                                       "Maestro Class in VSTA::GetColAndRowByReagentColumn(): ", _
                                       "Invalid input volumne. Please check your input parameter - p_AspirateVolume.")
                    Exit Sub
                End Try

                ' The plate reports failure through ReturnErrorMessage rather than by throwing. An
                ' empty message means the ByRef row, column and start column are valid.
                i.GetColAndRowByReagentColumn(CStr(ReagentCol), CDbl(InputVol), RowNum, ColNum, StartCol, ReturnErrorMessage)
                If ReturnErrorMessage.Equals(String.Empty) Then
                    Me.SetLocalVariableValue("l_Row", RowNum)
                    Me.SetLocalVariableValue("l_Col", ColNum)
                    Me.SetLocalVariableValue("l_AspirateColStart", StartCol)
                Else
                    Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                    RaiseErrorFromVSTA(-9999, _
                                       "Maestro Class in VSTA::GetColAndRowByReagentColumn(): ", _
                                       ReturnErrorMessage)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Loads the barcode index sheet named by g_IndexWorkSheet from the same workbook as the plate
    ''' sheet. A result of Nothing, or one whose MaxBarcodeIndex is 0, is treated as a failed read
    ''' and flags the abort. m_BarcodeIndex keeps whatever was returned either way. Each call that
    ''' does not throw ends with a two-second pause.
    ''' </summary>
    Public Sub ReadDNABarcodeIndex()

        Dim IndexArrayTable As String
        Dim objIndex As CReadIndexWorkbook
        m_BarcodeIndex = Nothing
        objIndex = New CReadIndexWorkbook()

        Try
            Dim strIndexFileName As String
            strIndexFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _
                         CStr(Me.GetGlobalVariableValue("g_ExcelWorkBook")))

            IndexArrayTable = CStr(Me.GetGlobalVariableValue("g_IndexWorkSheet"))


            m_BarcodeIndex = objIndex.ReadIndexWorkbook(strIndexFileName, IndexArrayTable)
            ' A MaxBarcodeIndex of 0 counts as a failed read even though an object came back.
            If m_BarcodeIndex IsNot Nothing AndAlso m_BarcodeIndex.MaxBarcodeIndex = 0 Then
                Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                RaiseErrorFromVSTA(-9999, "Maestro::ReadDNABarcodeIndex", _
                     " Unable to read barcode index spreadsheet. Please verify that the index sheet specified by the variable g_IndexWorkSheet matches the one in the workbook.")
            End If

            If m_BarcodeIndex Is Nothing Then
                Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                RaiseErrorFromVSTA(-9999, "Maestro::ReadDNABarcodeIndex", _
                     " Unable to read barcode index spreadsheet. Please verify that the index sheet specified by the variable g_IndexWorkSheet matches the one in the workbook.")
            End If
            Thread.Sleep(2000)
        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::ReadDNABarcodeIndex", _
                  " Unable to read barcode index spreadsheet.")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Publishes the sample count as g_NumberOfSamples, reading the index first if needed. If the
    ''' index is still Nothing after the read, the property access throws and the handler flags the
    ''' abort.
    ''' </summary>
    Public Sub GetNumberOfDNABarcodeSamples()
        Dim NumberOfSamples As Integer

        Try
            If m_BarcodeIndex Is Nothing Then
                Call ReadDNABarcodeIndex()
            End If
            NumberOfSamples = m_BarcodeIndex.NumberOfSamples
            Me.SetGlobalVariableValue("g_NumberOfSamples", NumberOfSamples)

        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::GetNumberOfDNABarcodeSamples", _
            " Unable to get barcode sample list.")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Publishes MaxBarcodeIndex as l_MaxBarcodeIndex, with the same on-demand read and the same
    ''' failure path as the sample count macro.
    ''' </summary>
    Public Sub GetMaxBarcodeIndex()

        Dim MaxBarcodeIndex As Integer

        Try
            If m_BarcodeIndex Is Nothing Then
                Call ReadDNABarcodeIndex()
            End If
            MaxBarcodeIndex = m_BarcodeIndex.MaxBarcodeIndex
            Me.SetLocalVariableValue("l_MaxBarcodeIndex", MaxBarcodeIndex)

        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::GetMaxBarcodeIndex", _
            " Unable to get max barcode index.")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Gathers every sample whose IndexID equals l_BarcodeIndexCounter for
    ''' GetSampleInfoForIndexLoopCounter to walk. It does not load the index itself, so
    ''' ReadDNABarcodeIndex, or a getter that calls it, must run first; with no index the handler
    ''' flags the abort. With no matching sample, l_SourceWellID is empty, the aspirate row and
    ''' column are 0, and l_NumIndex keeps its earlier value.
    ''' </summary>
    Public Sub GetNextBarcodeIndexID()
        Dim RowNum As Integer = 0
        Dim ColNum As Integer = 0

        Try
            Dim NumberOfIndex As Integer = 0
            Dim BarcodeIndexCounter As Integer = 0
            Dim SampleList As List(Of CSample)
            m_SourceWellID = String.Empty
            If m_SampleListForThisIndex Is Nothing Then
                m_SampleListForThisIndex = New List(Of CSample)
            Else
                m_SampleListForThisIndex.Clear()
            End If

            SampleList = m_BarcodeIndex.SampleList
            If Not SampleList Is Nothing Then
                ' The counter is compared with IndexID exactly, so counter 3 selects only samples
                ' whose IndexID is 3.
                BarcodeIndexCounter = Convert.ToInt32(Me.GetLocalVariableValue("l_BarcodeIndexCounter"))

                For Each cs As CSample In SampleList

                    If cs.IndexID = BarcodeIndexCounter Then
                        m_SampleListForThisIndex.Add(cs)
                        ' Overwritten on every match, so the source well of the last matching
                        ' sample is kept.
                        m_SourceWellID = cs.SourceWellID
                    End If
                Next

                ' Row and column are worked out only when at least one sample matched; otherwise
                ' the zeros set at the start are written.
                If m_SampleListForThisIndex.Count > 0 Then

                    Me.SetLocalVariableValue("l_NumIndex", m_SampleListForThisIndex.Count)
                    Call GetRowColBasedOnWellID(m_SourceWellID, RowNum, ColNum)
                End If
                Me.SetLocalVariableValue("l_SourceWellID", m_SourceWellID)
                Me.SetLocalVariableValue("l_AspirateCol", ColNum)
                Me.SetLocalVariableValue("l_AspirateRow", RowNum)
            End If

        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::GetNextBarcodeIndexID", _
            " Unable to retrieve barcode index ID.")
            Exit Sub

        End Try
    End Sub
    ''' <summary>
    ''' Writes the index, pool and sample IDs and both wells of the sample at zero-based position
    ''' l_SubIndex in the list built by GetNextBarcodeIndexID. The aspirate row and column come from
    ''' m_SourceWellID, the well recorded for the whole index. The destination well is spread onto
    ''' the finer grid below.
    ''' </summary>
    Public Sub GetSampleInfoForIndexLoopCounter()
        Dim RowNum As Integer = 0
        Dim ColNum As Integer = 0

        Try
            Dim SubIndex As Integer = 0
            Dim SampleNum As Integer = 0
            SubIndex = Convert.ToInt32(Me.GetLocalVariableValue("l_SubIndex"))
            Dim cs As CSample = m_SampleListForThisIndex(SubIndex)

            If SubIndex < m_SampleListForThisIndex.Count Then
                Me.SetLocalVariableValue("l_IndexID", cs.IndexID)
                Me.SetLocalVariableValue("l_PoolID", cs.PoolID)
                Me.SetLocalVariableValue("l_SampleID", cs.SampleID)
                Call GetRowColBasedOnWellID(m_SourceWellID, RowNum, ColNum)
                Me.SetLocalVariableValue("l_AspirateCol", ColNum)
                Me.SetLocalVariableValue("l_AspirateRow", RowNum)
                Me.SetLocalVariableValue("l_SourceWellID", cs.SourceWellID)

                Call GetRowColBasedOnWellID(cs.DestinationWellID, RowNum, ColNum)
                ' Same mapping as Compute384WellRowColOffSet, written inline: row r becomes 2r - 1
                ' and column c becomes 2c - 1. Row 8, column 12 therefore lands at row 15, column
                ' 23, and row 1, column 1 stays at 1, 1. Rows outside 1 to 8 and columns outside 1
                ' to 12 pass through unchanged.
                Select Case RowNum
                    Case 1
                        RowNum = RowNum
                    Case 2
                        RowNum = RowNum + 1
                    Case 3
                        RowNum = RowNum + 2
                    Case 4
                        RowNum = RowNum + 3
                    Case 5
                        RowNum = RowNum + 4
                    Case 6
                        RowNum = RowNum + 5
                    Case 7
                        RowNum = RowNum + 6
                    Case 8
                        RowNum = RowNum + 7
                End Select
                Select Case ColNum
                    Case 1
                        ColNum = ColNum
                    Case 2
                        ColNum = ColNum + 1
                    Case 3
                        ColNum = ColNum + 2
                    Case 4
                        ColNum = ColNum + 3
                    Case 5
                        ColNum = ColNum + 4
                    Case 6
                        ColNum = ColNum + 5
                    Case 7
                        ColNum = ColNum + 6
                    Case 8
                        ColNum = ColNum + 7
                    Case 9
                        ColNum = ColNum + 8
                    Case 10
                        ColNum = ColNum + 9
                    Case 11
                        ColNum = ColNum + 10
                    Case 12
                        ColNum = ColNum + 11
                End Select
                Me.SetLocalVariableValue("l_DispenseCol", ColNum)
                Me.SetLocalVariableValue("l_DispenseRow", RowNum)
                Me.SetLocalVariableValue("l_DestinationWellID", cs.DestinationWellID)

            End If
        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::GetSampleInfoForIndexLoopCounter", _
            " Unable to to read/write Maestro local variable.")
            Exit Sub

        End Try

    End Sub
    ''' <summary>
    ''' Copies the index's one-to-one flag into l_IsOneToOneMapping. m_BarcodeIndex must already be
    ''' loaded, because there is no handler here.
    ''' </summary>
    Public Sub IsOneToOneMapping()

        Me.SetLocalVariableValue("l_IsOneToOneMapping", m_BarcodeIndex.IsOneToOneMap)

    End Sub
    ''' <summary>
    ''' Both transfers start at row 1 of the start columns that the index gives.
    ''' </summary>
    Public Sub SetAspirateDispenseColumn()
        Me.SetLocalVariableValue("l_DispenseCol", m_BarcodeIndex.DestinationWellColumnStart)
        Me.SetLocalVariableValue("l_DispenseRow", 1)
        Me.SetLocalVariableValue("l_AspirateCol", m_BarcodeIndex.SourceWellColumnStart)
        Me.SetLocalVariableValue("l_AspirateRow", 1)
    End Sub
    ''' <summary>
    ''' Maps a row from 1 to 8 and a column from 1 to 12 onto the odd rows and columns of the finer
    ''' grid: value n becomes 2n - 1, so row 3 becomes 5 and column 12 becomes 23. Any other value,
    ''' including 0, is returned unchanged.
    ''' </summary>
    Private Sub Compute384WellRowColOffSet(ByRef row As Integer, ByRef col As Integer)
        Select Case row
            Case 1
                row = row
            Case 2
                row = row + 1
            Case 3
                row = row + 2
            Case 4
                row = row + 3
            Case 5
                row = row + 4
            Case 6
                row = row + 5
            Case 7
                row = row + 6
            Case 8
                row = row + 7
        End Select
        Select Case col
            Case 1
                col = col
            Case 2
                col = col + 1
            Case 3
                col = col + 2
            Case 4
                col = col + 3
            Case 5
                col = col + 4
            Case 6
                col = col + 5
            Case 7
                col = col + 6
            Case 8
                col = col + 7
            Case 9
                col = col + 8
            Case 10
                col = col + 9
            Case 11
                col = col + 10
            Case 12
                col = col + 11
        End Select

    End Sub

    ''' <summary>
    ''' Only l_Column is updated. The row starts at 0, which the mapping leaves alone, so l_Column 6
    ''' becomes 11.
    ''' </summary>
    Public Sub GetRowColOffsetFor384WellPlate()
        Dim row As Integer
        Dim col As Integer
        Try
            col = CInt(Me.GetLocalVariableValue("l_Column"))

            Compute384WellRowColOffSet(row, col)
            Me.SetLocalVariableValue("l_Column", col)
        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "GetRowColOffsetFor384WellPlate", "Unable to get local variables")
        End Try
    End Sub
    ''' <summary>
    ''' Stores the host's current application name in g_ApplicationName, which ShowSampleSetupForm
    ''' and ShowUserScreen read later, and then shows the startup deck screen. An abort choice sets
    ''' g_ApplicationAborted and raises an error.
    ''' </summary>
    Public Sub InitialApplicatiomImageSetup()
        Dim AppName As String = Nothing
        Try
            AppName = Me.CurrentApplicationName
            Me.SetGlobalVariableValue("g_ApplicationName", AppName)
            Dim frmImage As New frmDeckSetup(AppName)

            Dim IsAbort As Boolean
            frmImage.ShowDialog(Me.HostWindow)
            IsAbort = frmImage.IsAbort
            If IsAbort Then
                Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                RaiseErrorFromVSTA("-9999", _
                           "Startup Screen", "User has Aborted")
            End If
        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "Maestro::InitialApplicatiomImageSetup", _
            " Unable to read/write application name.")
            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' Converts l_DeckNumber to l_DeckID with SCICLONE numbering, whatever the platform field
    ''' holds: 7 gives B2 and 20 gives D5.
    ''' </summary>
    Public Sub GetDeckIDByDeckNumber()
        Dim DeckID As String
        Dim DeckNumber As Integer

        Try
            DeckNumber = Convert.ToInt32(Me.GetLocalVariableValue("l_DeckNumber"))

            DeckID = LookUpDeckNumberID(DeckNumber, PlatformType.SCICLONE)
            Me.SetLocalVariableValue("l_DeckID", DeckID)
        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::GetDeckIDByDeckNumber", _
            " Unable to read lobal variables l_DeckNumber or l_DeckID.")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Splits l_TotalAspirateVol into equal transfers of at most 150. The cycle count is
    ''' Floor(total / 150) + 1, and the per-cycle volume is total / cycles, rounded. 200 gives 1.33,
    ''' so 2 cycles of 100; 100 gives 1 cycle of 100; 150 gives 2 cycles of 75. The total is read
    ''' through Int32 first, so a fractional input is rounded before the split.
    ''' </summary>
    Public Sub ComputeTransferCycles()
        Dim TotalAspirateVol As Single
        Dim TransferCycles As Integer
        Dim TransferVolumePerCycle As Integer
        Dim MaxTransferVolumePerCycle As Single = 150.0
        Dim Quotient As Single
        Try
            TotalAspirateVol = Convert.ToInt32(Me.GetLocalVariableValue("l_TotalAspirateVol"))
            Quotient = TotalAspirateVol / MaxTransferVolumePerCycle
            TransferCycles = Math.Floor(Quotient) + 1
            Me.SetLocalVariableValue("l_TransCycles", TransferCycles)
            ' A failure to write l_TransVolPerCycle is ignored, so l_TransCycles can be updated
            ' while the per-cycle volume is not.
            Try
                TransferVolumePerCycle = CInt(TotalAspirateVol / TransferCycles)
                Me.SetLocalVariableValue("l_TransVolPerCycle", TransferVolumePerCycle)
            Catch ex As Exception

            End Try
        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "Maestro::ComputeTransferCycles", _
            " Unable to compute number of transfer cycles. Make sure the following variables are defined: l_TotalAspirateVol,l_TransCycles, and l_TransVolPerCycle ")
            Exit Sub
        End Try

    End Sub
    Public Sub NGS_TellAlarmManagerToUsePopups()
        Me.AlarmManagerMode = CaliperLifeSciences.VSTA.MaestroMacroHost.Application.eAlarmManagerMode.ShowPopup
    End Sub

    ''' <summary>
    ''' Turns the text parameter p_NGSMain_IsEntryPoint into the Boolean l_IsEntryPoint. A parameter
    ''' that cannot be read counts as empty text.
    ''' </summary>
    Public Sub ConvertEntryPointToBoolean()
        Dim IsEntryPointSTr As String
        Dim IsEntryPoint As Boolean

        Try
            IsEntryPointSTr = Me.GetParameterVariableValue("p_NGSMain_IsEntryPoint").ToString()
        Catch ex As Exception
            ' probably not defined in the function call or m_IsEntryPoint built-in variable is not global
            IsEntryPointSTr = String.Empty
        End Try

        ' Only "true", ignoring case and surrounding spaces, gives True; anything else, such as
        ' "yes" or "1", gives False.
        If IsEntryPointSTr.Trim().ToUpper().Equals("TRUE") Then
            IsEntryPoint = True
        Else
            IsEntryPoint = False
        End If

        Try
            Me.SetLocalVariableValue("l_IsEntryPoint", IsEntryPoint)
        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "VSTA::ConvertEntryPointToBoolean", "Local variable 'l_IsEntryPoint' in main method is not defined. Please define this variable and try again.")
        End Try
    End Sub

    ''' <summary>
    ''' Modal sample setup dialog. OK writes the column count and the adapter choice to globals, and
    ''' any other result flags the abort and raises an error.
    ''' </summary>
    Public Sub ShowSampleSetupForm()
        Dim AppName As String
        Try
            AppName = CType(Me.GetGlobalVariableValue("g_ApplicationName"), String)

            Dim dlgSampleSetup As New DlgSampleSetup

            If dlgSampleSetup.ShowDialog(Me.HostWindow) = Windows.Forms.DialogResult.OK Then
                Me.SetGlobalVariableValue("g_NumberOfColumnsToProcess", dlgSampleSetup.SampleColumn)
                Me.SetGlobalVariableValue("g_IsAdapterPreBroadcast", dlgSampleSetup.IsPreBroadcastAdapters)
            Else
                Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                RaiseErrorFromVSTA(-9999, "ShowSampleSetupForm", "User Aborted")
            End If

        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "ShowSampleSetupForm", _
            "Unable to write to global variables:  g_NumberOfColumnsToProcess or g_IsAdapterPreBroadcast")
        End Try


    End Sub
    ''' <summary>
    ''' ShowTime and ShowBeadCaptureTime start the same countdown dialog on a background thread,
    ''' each with its own title, and return at once. SetWaitTimer decides later whether to wait for
    ''' the countdown.
    ''' </summary>
    Public Sub ShowTime()
        m_WaitTimer = Convert.ToBoolean(Me.GetGlobalVariableValue("g_TimerWait"))
        Call StartThread("Time Remaining")
    End Sub
    Public Sub ShowBeadCaptureTime()
        m_WaitTimer = Convert.ToBoolean(Me.GetGlobalVariableValue("g_TimerWait"))
        Call StartThread("Bead Capture Time Remaining")
    End Sub

    ''' <summary>
    ''' m_TitleString is set before the thread starts, so StartIncubationTime reads this title on
    ''' the new thread. IsBackground keeps the thread from holding the process open.
    ''' </summary>
    Private Sub StartThread(ByVal screenTitle As String)
        m_TitleString = screenTitle
        m_TimerThread = New Thread(AddressOf StartIncubationTime)
        m_TimerThread.IsBackground = True
        m_TimerThread.Start()

    End Sub
    ''' <summary>
    ''' Thread body: shows the countdown with the time text from g_IncubationTimer until the dialog
    ''' closes. Errors here set the abort flag from the background thread.
    ''' </summary>
    Private Sub StartIncubationTime()

        Dim mydialog As New LEXdlg_Delay_Time_dialog
        Try
            mydialog.TimeRemain = CType(Me.GetGlobalVariableValue("g_IncubationTimer"), String)
            mydialog.DelayTimeTitle = m_TitleString
            mydialog.ShowDialog(Me.HostWindow)
            If mydialog.StopDelay Then
            End If
        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::ShowTime", _
            " Unable to retrieve global variable: g_IncubationTimer.")
        End Try

    End Sub

    ''' <summary>
    ''' Shows the operator screen named by g_ScreenName from the application's screen folder under
    ''' common application data. An abort choice only sets g_ApplicationAborted and raises no error.
    ''' The call also refreshes m_IsSunkenDeckNGS for the tip-box code.
    ''' </summary>
    Public Sub ShowUserScreen()

        Try
            ' This reflects the deck setup type (either normal or sunken
            m_IsSunkenDeckNGS = Convert.ToBoolean(Me.GetGlobalVariableValue("g_IsSunkenDeckNGS"))

            Dim applicationFolder As String
            Dim ApplicationName As String
            Dim ScreenName As String

            applicationFolder = IO.Path.Combine(Environment.GetFolderPath( _
                                                          Environment.SpecialFolder.CommonApplicationData), _
                             CType(Me.GetGlobalVariableValue("g_ThisApplicationScreensPath"), String))

            ApplicationName = CType(Me.GetGlobalVariableValue("g_ApplicationName"), String)
            ScreenName = CType(Me.GetGlobalVariableValue("g_ScreenName"), String)

            Dim myImage As New frmDeckSetupScreen()
            myImage.SetUserScreen(ScreenName, applicationFolder, ApplicationName)
            myImage.ShowDialog(Me.HostWindow)
            If myImage.IsAbort Then
                Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            End If
        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::ShowUserScreen", _
            " Unable to retrieve global variable g_ScreenName, g_ThisApplicationScreensPath, or g_ApplicationName.")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Stores an application's screen pages once: when CheckImageByAppname returns True, nothing is
    ''' uploaded. Every .JPG file becomes a page numbered from its file name; the matching .TXT
    ''' file, numbered the same way, supplies that page's description text.
    ''' </summary>
    Private Sub UploadAppScreenToDB(ByVal appFolder As String, ByVal appName As String, ByVal screenName As String)

        Dim imageExtension As String = ".TXT"
        Dim asciiIMageExtension As String = ".JPG"
        Dim fullDir As String
        Dim IsFail As Boolean

        If m_CAppDBObj Is Nothing Then
            m_CAppDBObj = New CAppDBData()
        End If

        IsFail = m_CAppDBObj.CheckImageByAppname(appName)
        If IsFail = False Then
            Dim imageList As New List(Of System.Drawing.Image)
            Dim myImageDict As New Dictionary(Of Integer, String)
            Dim myAsciiImageDict As New Dictionary(Of Integer, String)
            fullDir = appFolder & screenName
            ' appFolder and screenName are joined as plain text, so appFolder must end with a path
            ' separator for the folder to be found.
            Dim files() As String = Directory.GetFiles(fullDir)
            Dim minPage As Integer
            Dim maxPage As Integer

            For fileIndex As Integer = 0 To files.Length - 1
                Dim f As String = files(fileIndex)

                Dim fi As New FileInfo(f)


                ' TXT page numbers start at the fifth character of the name and JPG page numbers
                ' at the eighth, with the extension removed. A JPG named with seven characters
                ' followed by 12 therefore gives page 12. Non-numeric text in that place makes
                ' Convert.ToInt32 throw, and two files with the same number make Add throw;
                ' neither is caught here.
                If fi.Extension.ToUpper.Equals(imageExtension) Then
                    Dim myimageIndex As Integer
                    myimageIndex = Convert.ToInt32(fi.Name.ToLower.Substring(4).Replace(imageExtension.ToLower, String.Empty))
                    myAsciiImageDict.Add(myimageIndex, f)
                ElseIf fi.Extension.ToUpper.Equals(asciiIMageExtension) Then
                    Dim myimageIndex As Integer
                    myimageIndex = Convert.ToInt32(fi.Name.ToLower.Substring(7).Replace(asciiIMageExtension.ToLower, String.Empty))
                    myImageDict.Add(myimageIndex, f)
                    If fileIndex = 0 Then
                        minPage = myimageIndex
                    End If
                    minPage = Math.Min(minPage, myimageIndex)
                    maxPage = Math.Max(maxPage, myimageIndex)
                End If
            Next
            Dim imagePageObjList As New List(Of CImagePage)

            Dim imagePath As String
            Dim asciiText As String
            ' Pages are built in number order from minPage to maxPage, skipping numbers that have
            ' no JPG. A number that has a JPG must also have a TXT, or the description lookup
            ' throws. Each page gets a new GUID as its database ID.
            For df As Integer = minPage To maxPage

                If myImageDict.ContainsKey(df) Then
                    imagePath = myImageDict(df)
                    asciiText = System.IO.File.ReadAllText(myAsciiImageDict(df))
                    Dim imagePageObj As New CImagePage()
                    imagePageObj.DBID = Guid.NewGuid.ToString()
                    imagePageObj.AppName = appName
                    imagePageObj.Description = asciiText
                    imagePageObj.ImageFile = imagePath
                    imagePageObj.ImagePageNumber = df
                    imagePageObj.DeckImage = Image.FromFile(imagePath)
                    imagePageObj.DeckID = String.Empty
                    imagePageObj.ImagePageChanged = True

                    imagePageObjList.Add(imagePageObj)
                End If
            Next

            'push to database
            m_CAppDBObj.PushImagePageObjectsToDB(imagePageObjList)
        End If
    End Sub


    ''' <summary>
    ''' When g_TimerWait is True, blocks until the last countdown thread ends. With no countdown
    ''' ever started, or g_TimerWait False, it returns at once, and Join on a thread that has
    ''' already finished also returns immediately.
    ''' </summary>
    Public Sub SetWaitTimer()

        Try
            If m_TimerThread Is Nothing Then

                Exit Sub

            End If

            m_WaitTimer = Convert.ToBoolean(Me.GetGlobalVariableValue("g_TimerWait"))
            If m_WaitTimer Then
                m_TimerThread.Join()
            End If


        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "Maestro::ShowUserScreen", _
            " Unable to retrieve global variable g_TimerWait.")
        End Try
    End Sub

    ''' <summary>
    ''' This reads the normalization sheet to retrieve the information
    ''' necessary to normalize DNA samples
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReadNormalizationWorkBook()

        ' The sheet is read and shown by frmNorm. On cancel nothing is stored; otherwise the
        ' sample list, the sample column count and g_TotalVolume are kept for the normalization
        ' macros.
        Dim SampleArrayTable As String
        Try
            Dim strFileName As String
            strFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _
                          CStr(Me.GetGlobalVariableValue("g_ExcelWorkBook")))

            SampleArrayTable = CStr(Me.GetGlobalVariableValue("g_ExcelWorkSheet"))

            Dim dlgNorm As New frmNorm(strFileName, SampleArrayTable)

            dlgNorm.ShowDialog(Me.HostWindow)

            If dlgNorm.IsCancel Then
                'was aborted by user or an error in original file read conditions.
                Me.SetGlobalVariableValue("g_ApplicationAborted", True)
                RaiseErrorFromVSTA(-9999, "ReadNormalizationWorkBook", "User has aborted the application")
            Else

                m_NormalizationList = dlgNorm.NormalizationList
                Me.SetGlobalVariableValue("g_NumberOfColumnsToProcess", dlgNorm.NumberOfSampleColumns)
                Me.SetGlobalVariableValue("g_TotalVolume", dlgNorm.TotalVolume)
            End If

        Catch ex As Exception
            Me.SetGlobalVariableValue("g_ApplicationAborted", True)
            RaiseErrorFromVSTA(-9999, "ReadNormalizationWorkBook", "Unable to load normalization file.")

        End Try
    End Sub
    ''' <summary>
    ''' Loads the normalization data on first use. After a cancelled load the list is still Nothing,
    ''' so Count throws and the handler reports it.
    ''' </summary>
    Public Sub GetTotalNormalizationSamples()
        Try
            If m_NormalizationList Is Nothing Then
                Call ReadNormalizationWorkBook()
            End If

            Me.SetLocalVariableValue("l_NumberOfSamples", m_NormalizationList.Count)
        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "Maestro::GetTotalNumberOfNormalizationSample", _
            "Unable to set local variable l_NumberOfSamples")

        End Try

    End Sub
    ''' <remarks>
    ''' Input local variable:  l_CurrentSampleIndex
    ''' Output local variable: l_SampleRowNumber, l_SampleColumnNumber, 
    ''' l_SampleAspirateVolume
    ''' </remarks>
    Public Sub GetNextNormalizationSample()
        Dim SampleColumnNumber As Integer = 0
        Dim SampleAspirateVolume As Single = 0.0
        Dim CurrentSampleIndex As Integer
        Dim SampleRowNumber As Integer = 0
        Dim currentSample As CNorm
        ' l_CurrentSampleIndex is one-based, so 1 reads element 0. It is read before the Try, so a
        ' failure there bypasses this method's handler.
        CurrentSampleIndex = CInt(Me.GetLocalVariableValue("l_CurrentSampleIndex"))

        Try
            If m_NormalizationList Is Nothing Then
                Call GetTotalNormalizationSamples()
            End If
            currentSample = m_NormalizationList(CurrentSampleIndex - 1)

            ' A Nothing entry leaves row, column and volume at 0 and still writes them.
            If Not currentSample Is Nothing Then
                SampleAspirateVolume = CSng(currentSample.Sample.ConcentrationVolume)

                Call GetRowColBasedOnWellID(currentSample.SourceWellID, SampleRowNumber, SampleColumnNumber)

            End If
            Me.SetLocalVariableValue("l_SampleRowNumber", SampleRowNumber)
            Me.SetLocalVariableValue("l_SampleColumnNumber", SampleColumnNumber)
            Me.SetLocalVariableValue("l_SampleAspirateVolume", SampleAspirateVolume)
        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "Maestro::GetNextNormalizationSample", _
            "Unable to set local variable l_SampleRowNumber, l_SampleColumnNumber, or l_SampleAspirateVolume")
        End Try

    End Sub
    ''' <summary>
    ''' Reads the plates first and the barcode index second. Each reader reports and flags its own
    ''' errors, so this handler sees only failures that escape them.
    ''' </summary>
    Public Sub ValidateWorkBook()
        Try

            Call ReadExcelSpreadSheet()
            Call ReadDNABarcodeIndex()

        Catch ex As Exception
            RaiseErrorFromVSTA(-9999, "VSTA::ValidateWorkBook", _
            "Unable to validate reagent sheet. Please check to make sure the sheet(s) are in correct format")
        End Try

    End Sub

    ''' <summary>
    ''' This methods gets the major steps from Maestro Global variables and calls POPDECK Class determine sample processing  
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InitializeDeckData()

        ' Must run before PopulateDeckLocation, PopulateMaestroDeckForStep and
        ' DisplayDeckConfirmationScreen. It publishes this object in MainModule._maestro and
        ' starts a new, empty deck population, discarding any earlier one.
        Dim numberofmajorsteps As Integer
        Dim stepnames() As String
        Dim ApplicationName As String
        Dim i As Integer

        MainModule._maestro = Me
        m_DeckPopulation = New CDeckPopulation

        numberofmajorsteps = CInt(Me.GetGlobalVariableValue("g_NumberOfMajorSteps"))
        ' The array is sized N + 2 and slot 0 stays empty, so step i sits at index i. With 3
        ' steps, g_StepName1 to g_StepName3 fill slots 1 to 3 of a five-slot array.
        ReDim stepnames(numberofmajorsteps + 1)

        For i = 1 To numberofmajorsteps
            stepnames(i) = CStr(Me.GetGlobalVariableValue("g_StepName" & i))
        Next
        ApplicationName = CStr(Me.GetGlobalVariableValue("g_ApplicationName"))

        m_DeckPopulation.InitializeMajorSteps(numberofmajorsteps, stepnames, ApplicationName)
    End Sub


    ''' <summary>
    ''' This methods get the process parameters based on the major step
    ''' For each deck position, the information regarding the consumable type, number of stacked consumables,
    ''' lid presence, tray presence and comment visible to the operator is to be to be determine here. 
    ''' This method is to be called for each deck position used by a given protocol.
    ''' Affected Maestro Classes: clsDECK, clsPOPDECK, clsPOPDECKLIST
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PopulateDeckLocation()

        ' Input is five comma-separated fields: location, consumable name, location type, number
        ' stacked and lid flag, for example A2,MyPlate,PlateLocator,1,False. Fewer than five
        ' fields make the indexing throw, and there is no handler here.
        Dim params() As String = Split(MacroParameterInputs, ",")

        ' The location is upper-cased but not trimmed, so it must contain no spaces to pass
        ' CheckLocation. The consumable name and location type are trimmed.
        Dim LocationString As String = params(0).ToUpper()
        Dim ConsumableName As String = params(1).Trim()           'Name of the consumable to be used at "LocationString"
        Dim LocationTypeString As String = params(2).Trim()
        Dim NumStacked As Integer = CInt(params(3))
        Dim PresenceOfLid As Boolean = CBool(params(4))

        Dim MajorStep As Integer                'The major step number
        Dim LocationTypeEnum As eLocationType   'Location type string converted to enum set 
        Dim CPACConsumableFacility As String    'The CPAC facility name 

        If m_DeckPopulation Is Nothing Then
            RaiseErrorFromVSTA(1, "PopulateDeckLocation()", _
                               "Please call the VSTA Macro InitializeDeckData prior to calling PopulateDeckLocation.")
        End If

        If LocationString = String.Empty Then
            RaiseErrorFromVSTA(1, "Error in PopulateDeckLocation()", _
                               "PopulateDeckLocation requires a string Input Parameter 1 stipulating the Location.")
        ElseIf Not CheckLocation(LocationString) Then
            ' validate that the location is valid
            RaiseErrorFromVSTA(1, "Error in PopulateDeckLocation()", _
                               "Location: " & LocationString & " is not a valid Deck Location.")
        End If

        If LocationTypeString = String.Empty Then
            RaiseErrorFromVSTA(1, "Error in PopulateDeckLocation()", _
                               "PopulateDeckLocation requires a string Input Parameter 3 stipulating the Location Type.")
        End If

        MajorStep = CInt(Me.GetGlobalVariableValue("g_MajorStep"))
        LocationTypeEnum = LookupLocationType(LocationTypeString)

        CPACConsumableFacility = String.Empty
        ' A named consumable must exist in the database, and its facility name becomes the
        ' location plus " Consumable", such as "A2 Consumable". An empty name leaves the position
        ' without a consumable and the facility empty.
        If Not ConsumableName = String.Empty Then
            If DeckUtils.DoesConsumableExist(ConsumableName) Then
                CPACConsumableFacility = LocationString & " Consumable"
            Else
                RaiseErrorFromVSTA(1, "Error in PopulateDeckLocation()", _
                               "Consumable '" & ConsumableName & "' does not exist in the Consumables Database.")
            End If
        End If

        m_DeckPopulation.AddConsumableToMajorStep(MajorStep, LocationString, LocationTypeEnum, _
                                                      ConsumableName, CPACConsumableFacility, NumStacked, PresenceOfLid)
    End Sub

    ''' <summary>
    ''' This method is to be called before PopulateMaestroDeckForSetup and after.
    ''' PopulateMaestroDeckForSetup method fills out or updates the Maestro Deck for the step being setup by the current program step.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PopulateMaestroDeckForStep()
        ' Macro form of the step population. The step comes from g_MajorStep. The layout defaults
        ' to MainLayout.
        Dim ReleaseID As String
        Dim LayoutName As String = "MainLayout"
        Dim MajorStep As Integer
        Dim params() As String

        MajorStep = CInt(Me.GetGlobalVariableValue("g_MajorStep"))

        If m_DeckPopulation Is Nothing Then
            RaiseErrorFromVSTA(1, "PopulateMaestroDeckForStep()", _
                               "Please call the VSTA Macro InitializeDeckData prior to calling PopulateMaestroDeckForSetup.")
        End If

        ' Split on empty input yields one empty element, so the default layout name is kept;
        ' otherwise the first field replaces it.
        params = Split(MacroParameterInputs, ",")
        If Not params(0) = String.Empty Then
            LayoutName = params(0)

        End If
        Call PopulateMaestroDeckForStep(MajorStep, LayoutName)


    End Sub
    ''' <summary>
    ''' Display information about the Deck for the current application step.  This is used for confirmation by the operator.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisplayDeckConfirmationScreen()

        ' Shows the deck contents of the current major step, using the folder named by
        ' g_DeckLayoutFolder under common application data, for the operator to confirm. The
        ' dialog's result is not read here.
        Dim DeckLayoutFolder As String
        Dim MajorStep As Integer

        MainModule._maestro = Me
        DeckLayoutFolder = IO.Path.Combine(Environment.GetFolderPath( _
                                                          Environment.SpecialFolder.CommonApplicationData), _
                                                          CStr(Me.GetGlobalVariableValue("g_DeckLayoutFolder")))

        MajorStep = CInt(Me.GetGlobalVariableValue("g_MajorStep"))

        If m_DeckPopulation Is Nothing Then
            RaiseErrorFromVSTA(1, "DisplayDeckConfirmationScreen()", _
                               "Please call the VSTA Macro InitializeDeckData prior to calling DisplayDeckConfirmationScreen.")
        End If

        Dim myImage As New frmDeckLayout()

        myImage.PrepareContentForDisplay(DeckLayoutFolder, MajorStep, m_DeckPopulation)
        myImage.ShowDialog(Me.HostWindow)
        myImage.Dispose()

    End Sub
#Region "Vision Executor Functions"
    ''' <summary>
    ''' Resets all vision state and must run before any other vision macro. The consumable
    ''' dictionary starts empty, so VisionSetCurrentLayoutName must follow before consumables can be
    ''' looked up. Feature results from any earlier run are dropped.
    ''' </summary>
    Public Sub VisionInit()
        Try
            ' initialize member variables
            _vExec = New CVisionExecutor

            ' Simulation is chosen only when the host property SimulationMode is exactly the text
            ' True.
            If QueryMaestroProperty("SimulationMode", String.Empty) = "True" Then
                _vExec.init(True, Me)
            Else
                _vExec.init(False, Me)
            End If

            _currentLayoutName = String.Empty
            _currentDeckLocation = String.Empty
            _currentExpectedNotch = String.Empty
            _currentExpectedColor = String.Empty

            _allDeckConsumablesDict = New Dictionary(Of String, CConsumable)

            _consumablesManager = New CConsumablesManager
            _consumablesManager.LoadConsumables(String.Empty)

            _currentConsumable = Nothing
            _currentConsumableName = String.Empty
            _currentConsumableCategory = String.Empty

            _visionFeatureResults = New Collection

            _brightness = 5
        Catch ex As Exception
            RaiseErrorFromVSTA(1, "Error in VisionInit()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each VisionRec macro checks one 2x2 block. _loc is set first because the three helper calls
    ''' in the argument list read it. The slot order is the anchor, the next letter, the next
    ''' number, then both, for example A2, B2, A3, B3. VisionOKToProceed_CheckSingleLocation uses
    ''' the same order for its error slots.
    ''' </summary>
    Public Sub VisionRecA2()
        Try
            _loc(0) = "A2"
            _loc(1) = "B2"
            _loc(2) = "A3"
            _loc(3) = "B3"

            _vExec.RecF(GetConsumableFromDict(_loc(0)), GetConsumableFromDict(_loc(1)), GetConsumableFromDict(_loc(2)), GetConsumableFromDict(_loc(3)),
                        GetDeckLocationTypes, GetDeckLocationsNumStackedConsumables, GetDeckLocationsWithLidPresent)

        Catch ex As Exception
            RaiseErrorFromVSTA(2, "Error in VisionRecA2()", ex.Message)
        End Try
    End Sub

    Public Sub VisionRecC2()
        Try
            _loc(0) = "C2"
            _loc(1) = "D2"
            _loc(2) = "C3"
            _loc(3) = "D3"

            _vExec.RecF(GetConsumableFromDict(_loc(0)), GetConsumableFromDict(_loc(1)), GetConsumableFromDict(_loc(2)), GetConsumableFromDict(_loc(3)),
                        GetDeckLocationTypes, GetDeckLocationsNumStackedConsumables, GetDeckLocationsWithLidPresent)

        Catch ex As Exception
            RaiseErrorFromVSTA(3, "Error in VisionRecC2()", ex.Message)
        End Try
    End Sub

    Public Sub VisionRecC4()
        Try
            _loc(0) = "C4"
            _loc(1) = "D4"
            _loc(2) = "C5"
            _loc(3) = "D5"

            _vExec.RecF(GetConsumableFromDict(_loc(0)), GetConsumableFromDict(_loc(1)), GetConsumableFromDict(_loc(2)), GetConsumableFromDict(_loc(3)),
                        GetDeckLocationTypes, GetDeckLocationsNumStackedConsumables, GetDeckLocationsWithLidPresent)

        Catch ex As Exception
            RaiseErrorFromVSTA(4, "Error in VisionRecC4()", ex.Message)
        End Try
    End Sub

    Public Sub VisionRecA4()
        Try
            _loc(0) = "A4"
            _loc(1) = "B4"
            _loc(2) = "A5"
            _loc(3) = "B5"

            _vExec.RecF(GetConsumableFromDict(_loc(0)), GetConsumableFromDict(_loc(1)), GetConsumableFromDict(_loc(2)), GetConsumableFromDict(_loc(3)),
                        GetDeckLocationTypes, GetDeckLocationsNumStackedConsumables, GetDeckLocationsWithLidPresent)

        Catch ex As Exception
            RaiseErrorFromVSTA(5, "Error in VisionRecA4()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the location type name of each of the four slots for the current g_MajorStep, found
    ''' through LookupDeckNumber on each slot's ID. The major step is read again for every slot.
    ''' </summary>
    Private Function GetDeckLocationTypes() As String()
        Dim locTypes() As String = {String.Empty, String.Empty, String.Empty, String.Empty}
        Dim majorStep As Integer
        For sel As Integer = 0 To 3
            majorStep = CInt(Me.GetGlobalVariableValue("g_MajorStep"))
            locTypes(sel) = m_DeckPopulation.DeckList(majorStep).DeckLayoutList(m_DeckPopulation.LookupDeckNumber(_loc(sel))).LocationType.ToString
        Next
        Return locTypes
    End Function

    ''' <summary>
    ''' Returns the expected stack count for each slot; every one of the initial 1s is overwritten.
    ''' </summary>
    Private Function GetDeckLocationsNumStackedConsumables() As Integer()
        Dim numExpectedStackedConsumables() As Integer = {1, 1, 1, 1}

        For sel As Integer = 0 To 3
            numExpectedStackedConsumables(sel) = GetStackedConsumablesAtLocation(_loc(sel))
        Next

        Return numExpectedStackedConsumables
    End Function

    Private Function GetDeckLocationsWithLidPresent() As Boolean()
        Dim LidPresentAtLocations() As Boolean = {False, False, False, False}
        Dim majorStep As Integer

        For selection As Integer = 0 To 3
            majorStep = CInt(Me.GetGlobalVariableValue("g_MajorStep"))
            LidPresentAtLocations(selection) = m_DeckPopulation.DeckList(majorStep).DeckLayoutList(m_DeckPopulation.LookupDeckNumber(_loc(selection))).Lid
        Next

        Return LidPresentAtLocations
    End Function

    ''' <summary>
    ''' Stack count recorded for a location in the current major step, found through its deck
    ''' number. The notch, height and stack-count vision macros use it.
    ''' </summary>
    Private Function GetStackedConsumablesAtLocation(ByVal location As String) As Integer
        Dim majorStep As Integer

        majorStep = CInt(Me.GetGlobalVariableValue("g_MajorStep"))
        Return m_DeckPopulation.DeckList(majorStep).DeckLayoutList(m_DeckPopulation.LookupDeckNumber(location)).NumberOfStackedConsumables
    End Function

    Public Sub VisionTips()
        Try
            _vExec.TipDetect()

        Catch ex As Exception
            RaiseErrorFromVSTA(6, "Error in VisionTips()", ex.Message)
        End Try
    End Sub

    Public Sub VisionHeight()
        Try
            Dim loc As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))
            _vExec.CalcHeight(loc)

        Catch ex As Exception
            RaiseErrorFromVSTA(7, "Error in VisionHeight()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses _currentExpectedNotch, so VisionSetCurrentDeckLocationAndConsumable must already have
    ''' run for the same location.
    ''' </summary>
    Public Sub VisionNotchOn96() 'this is the "On" deck. the method name is backward which we are slowly changing
        Try
            Dim loc As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))

            _vExec.NotchDetect_96(_currentExpectedNotch, GetStackedConsumablesAtLocation(loc))
        Catch ex As Exception
            RaiseErrorFromVSTA(8, "Error in VisionNotchOn96()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the consumable itself rather than the stack count; an empty location passes Nothing.
    ''' </summary>
    Public Sub VisionNotchOn96DWP() 'use for notch detection on Deepwell and 96 Microplate
        Try
            Dim loc As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))
            Dim cons As CConsumable = GetConsumableFromDict(loc)

            _vExec.NotchDetect_96DWP(_currentExpectedNotch, cons)
        Catch ex As Exception
            RaiseErrorFromVSTA(9, "Error in VisionNotchOn96DWP()", ex.Message)
        End Try
    End Sub

    Public Sub VisionNotchOn384()
        Try
            Dim loc As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))

            _vExec.NotchDetect_384(_currentExpectedNotch, GetStackedConsumablesAtLocation(loc))
        Catch ex As Exception
            RaiseErrorFromVSTA(10, "Error in VisionNotchOn384()", ex.Message)
        End Try
    End Sub

    Public Sub VisionNotchOn4Well()
        Try
            Dim loc As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))
            Dim cons As CConsumable = GetConsumableFromDict(loc)

            _vExec.NotchDetect_4Well(_currentExpectedNotch, cons)
        Catch ex As Exception
            RaiseErrorFromVSTA(11, "Error in VisionNotchOn4Well()", ex.Message)
        End Try
    End Sub

    Public Sub VisionNotchOn12Well()
        Try
            _vExec.NotchDetect_12Well(_currentExpectedNotch, GetConsumableFromDict(CStr(GetGlobalVariableValue("g_VisionDeckLocation"))))
        Catch ex As Exception
            RaiseErrorFromVSTA(12, "Error in VisionNotchOn12Well()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sunken-deck check anchored at A1, with the consumables of A0, B0, A1 and B1 in that order
    ''' and Nothing where a location is empty.
    ''' </summary>
    Public Sub VisionSunkenDeckA1()
        Try
            _vExec.SunkenDeck("A1", GetConsumableFromDict("A0"), GetConsumableFromDict("B0"), GetConsumableFromDict("A1"), GetConsumableFromDict("B1"))
        Catch ex As Exception
            RaiseErrorFromVSTA(13, "Error in VisionSunkenDeckA1()", ex.Message)
        End Try
    End Sub

    Public Sub VisionSunkenDeckC1()
        Try
            _vExec.SunkenDeck("C1", GetConsumableFromDict("C0"), GetConsumableFromDict("D0"), GetConsumableFromDict("C1"), GetConsumableFromDict("D1"))
        Catch ex As Exception
            RaiseErrorFromVSTA(14, "Error in VisionSunkenDeckC1()", ex.Message)
        End Try
    End Sub

    Public Sub VisionRelease()
        Try
            _vExec.Release()

        Catch ex As Exception
            RaiseErrorFromVSTA(15, "Error in VisionRelease()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reports simulation mode as 1 or 0 in g_VisionInSimMode, using the same test as VisionInit.
    ''' </summary>
    Public Sub VisionCheckSimulationMode()
        Try
            If QueryMaestroProperty("SimulationMode", String.Empty) = "True" Then
                SetGlobalVariableValue("g_VisionInSimMode", 1)
            Else
                SetGlobalVariableValue("g_VisionInSimMode", 0)
            End If
        Catch ex As Exception
            RaiseErrorFromVSTA(16, "Error in VisionCheckSimulationMode()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the layout name from the first comma-separated input and fills the consumable
    ''' dictionary for it. The dictionary is filled with Add, so a second call without VisionInit in
    ''' between throws on the first repeated key and is reported as error 17.
    ''' </summary>
    Public Sub VisionSetCurrentLayoutName()
        Try
            Dim params() As String = Split(MacroParameterInputs, ",")
            _currentLayoutName = params(0)
            OrchestratePopulatingDict()
        Catch ex As Exception
            RaiseErrorFromVSTA(17, "Error in VisionSetCurrentLayoutName()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes g_VisionDeckLocation the current location and publishes its consumable's name,
    ''' category, density, height and well shape to globals. g_VisionOKToProceed_SingleLocation
    ''' starts True and is set False when the location is empty or unknown. An unknown location also
    ''' throws, reported as error 18, which means the dictionary was not filled for this layout.
    ''' </summary>
    Public Sub VisionSetCurrentDeckLocationAndConsumable()
        Try

            Me.SetGlobalVariableValue("g_VisionOKToProceed_SingleLocation", True)
            _currentDeckLocation = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))

            If _allDeckConsumablesDict.ContainsKey(_currentDeckLocation) Then
                If Not _allDeckConsumablesDict(_currentDeckLocation) Is Nothing Then
                    _currentConsumable = _allDeckConsumablesDict(_currentDeckLocation)
                    _currentConsumableName = _currentConsumable.Name
                    _currentConsumableCategory = _currentConsumable.Category

                    Me.SetGlobalVariableValue("g_VisionConsumableName", _currentConsumable.Name)
                    Me.SetGlobalVariableValue("g_VisionConsumableCategory", _currentConsumable.Category)
                    Me.SetGlobalVariableValue("g_VisionConsumableDensity", _currentConsumable.Density)
                    Me.SetGlobalVariableValue("g_VisionConsumableHeight", _currentConsumable.Height)
                    Me.SetGlobalVariableValue("g_VisionConsumableWellShape", _currentConsumable.WellShape)
                    ' The first notch flag that is set wins, checked in the order UL, LL, UR, LR.
                    If _currentConsumable.NotchUL Then
                        _currentExpectedNotch = "ul"
                    ElseIf _currentConsumable.NotchLL Then
                        _currentExpectedNotch = "ll"
                    ElseIf _currentConsumable.NotchUR Then
                        _currentExpectedNotch = "ur"
                    ElseIf _currentConsumable.NotchLR Then
                        _currentExpectedNotch = "lr"
                    End If

                    _currentExpectedColor = _currentConsumable.Color
                Else
                    Me.SetGlobalVariableValue("g_VisionOKToProceed_SingleLocation", False)
                    _currentConsumable = Nothing
                End If
            Else
                Me.SetGlobalVariableValue("g_VisionOKToProceed_SingleLocation", False)
                _currentConsumable = Nothing
                Throw New Exception("Deck Consumables dictionary is not properly initialized.")
            End If

        Catch ex As Exception
            RaiseErrorFromVSTA(18, "Error in VisionSetCurrentDeckLocationAndConsumable()", ex.Message)
        End Try
    End Sub

    Public Sub VisionStoreSunkenDeck()
        Try
            Dim logVisionsToDatabase As Boolean = CBool(Me.GetGlobalVariableValue("g_VisionLogToDatabase"))

            _vExec.storeDiagnoseSunkenDeck(_currentDeckLocation, _visionFeatureResults, logVisionsToDatabase)
        Catch ex As Exception
            RaiseErrorFromVSTA(19, "Error in VisionStoreSunkenDeck()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stores recognition results under the block's anchor location and a key made of the four IDs
    ''' joined by |, such as A2|B2|A3|B3. It also makes the anchor the current location for the
    ''' store calls that follow.
    ''' </summary>
    Public Sub VisionStoreRec()
        Dim logVisionsToDatabase As Boolean
        Try
            logVisionsToDatabase = CBool(Me.GetGlobalVariableValue("g_VisionLogToDatabase"))

            _currentDeckLocation = _loc(0)
            _vExec.storeRec(_currentDeckLocation, _loc(0) & "|" & _loc(1) & "|" & _loc(2) & "|" & _loc(3), _visionFeatureResults, logVisionsToDatabase)
        Catch ex As Exception
            RaiseErrorFromVSTA(20, "Error in VisionStoreRec()", ex.Message)
        End Try
    End Sub

    Public Sub VisionStoreNotch()
        Try
            Dim logVisionsToDatabase As Boolean = CBool(Me.GetGlobalVariableValue("g_VisionLogToDatabase"))
            _vExec.StoreNotch(_currentDeckLocation, _currentExpectedNotch, _visionFeatureResults, logVisionsToDatabase)
        Catch ex As Exception
            RaiseErrorFromVSTA(21, "Error in VisionStoreNotch()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The expected stack count is passed to the executor as text.
    ''' </summary>
    Public Sub VisionStoreHeight()
        Try
            Dim numExpectedStackedConsumables As Integer = GetStackedConsumablesAtLocation(_currentDeckLocation)
            Dim logVisionsToDatabase As Boolean = CBool(Me.GetGlobalVariableValue("g_VisionLogToDatabase"))

            _vExec.storeHeight(_currentDeckLocation, numExpectedStackedConsumables.ToString, _visionFeatureResults, logVisionsToDatabase)
        Catch ex As Exception
            RaiseErrorFromVSTA(22, "Error in VisionStoreHeight()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tips are stored with the fixed stack label ALL, under whichever location is current.
    ''' </summary>
    Public Sub VisionStoreTips()
        Try
            Dim numStacks As String = "ALL"
            Dim logVisionsToDatabase As Boolean = CBool(Me.GetGlobalVariableValue("g_VisionLogToDatabase"))

            _vExec.storeTips(_currentDeckLocation, numStacks, _visionFeatureResults, logVisionsToDatabase)
        Catch ex As Exception
            RaiseErrorFromVSTA(23, "Error in VisionStoreTips()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds 24 entries, A0 to D5: four letters for each number from 0 to 5.
    ''' </summary>
    Private Sub OrchestratePopulatingDict()

        ' Orchestrate populating the Dictionary.
        For i As Integer = 0 To 5
            PopulateDictEntry("A" & i.ToString)
            PopulateDictEntry("B" & i.ToString)
            PopulateDictEntry("C" & i.ToString)
            PopulateDictEntry("D" & i.ToString)
        Next
    End Sub

    ''' <summary>
    ''' A location with no deck variable in the layout maps to Nothing, so lookups see an empty
    ''' position rather than a missing key.
    ''' </summary>
    Private Sub PopulateDictEntry(ByVal deckLocation As String)
        Dim deckVar As String = GetDeckVarIDAtLocation(deckLocation, _currentLayoutName)
        If Not deckVar = String.Empty Then
            _allDeckConsumablesDict.Add(deckLocation, _consumablesManager.Consumable(deckVar))
        Else
            _allDeckConsumablesDict.Add(deckLocation, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs a diagnosis on each feature result flagged as an error, chosen by its Feature name:
    ''' Height, Notch, Rec, SD or Tip; any other name is skipped. When at least one error was found,
    ''' the operator decides whether to go on, and declining sets g_ApplicationAborted. The flag is
    ''' written as the strings "False" and "True".
    ''' </summary>
    Public Sub VisionCheckIfOkToProceed()
        Try
            Dim kIsAtLeastOneFeatureDetectedAsError As Boolean = False

            For Each _vFeaResult As CVisionFeature In _visionFeatureResults
                If _vFeaResult.ErrorFlag Then
                    kIsAtLeastOneFeatureDetectedAsError = True

                    If _vFeaResult.Feature = "Height" Then
                        _vExec.DiagnoseHeight(_vFeaResult)
                    ElseIf _vFeaResult.Feature = "Notch" Then
                        ' For Notch errors, Deep Well uses the general routine, other consumables
                        ' of density 96 use the 96-well routine, and everything else uses the
                        ' general routine. A Notch error at a location that holds Nothing would
                        ' throw here.
                        If _allDeckConsumablesDict(_vFeaResult.DeckLocation).Category = "Deep Well" Then
                            _vExec.DiagnoseNotch(_vFeaResult)
                        Else
                            If _allDeckConsumablesDict(_vFeaResult.DeckLocation).Density = 96 Then
                                _vExec.DiagnoseNotch_96(_vFeaResult)
                            Else
                                _vExec.DiagnoseNotch(_vFeaResult)
                            End If
                        End If
                    ElseIf _vFeaResult.Feature = "Rec" Then
                        _vExec.DiagnoseRec(_vFeaResult)
                    ElseIf _vFeaResult.Feature = "SD" Then
                        _vExec.DiagnoseSunkenDeck(_vFeaResult)
                    ElseIf _vFeaResult.Feature = "Tip" Then
                        _vExec.DiagnoseTip(_vFeaResult)
                    End If
                End If
            Next

            ' Reset on every run, even with no errors, so an abort flagged earlier is cleared
            ' here.
            Me.SetGlobalVariableValue("g_ApplicationAborted", "False")
            If kIsAtLeastOneFeatureDetectedAsError = True Then
                Dim okForm As New OKToProceedForm()
                okForm.ShowDialog(Me.HostWindow)
                If Not okForm.OKToProceed Then
                    Call SetGlobalVariableValue("g_ApplicationAborted", "True")
                End If
            End If
        Catch ex As Exception
            RaiseErrorFromVSTA(24, "Error in VisionCheckIfOkToProceed()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Decides from the block recognition results whether g_VisionDeckLocation can be worked. The
    ''' location gives its block anchor and its slot in the errors array: B4 gives anchor A4 and
    ''' slot 1, and D3 gives C2 and slot 3. Only a flagged Rec result for that anchor whose slot is
    ''' in error blocks it. A location outside the blocks, such as A1, gets no anchor and slot 0, so
    ''' no result matches and it passes.
    ''' </summary>
    Public Sub VisionOKToProceed_CheckSingleLocation()
        Try
            Dim currentDeckLocation As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))
            Dim majorStep As Integer
            Dim recLocAtVisDeckLoc As String = String.Empty
            Dim errorLoc As Integer = 0

            If (currentDeckLocation = "A2") Or (currentDeckLocation = "A3") Or (currentDeckLocation = "B2") Or (currentDeckLocation = "B3") Then
                recLocAtVisDeckLoc = "A2"
            ElseIf (currentDeckLocation = "C2") Or (currentDeckLocation = "C3") Or (currentDeckLocation = "D2") Or (currentDeckLocation = "D3") Then
                recLocAtVisDeckLoc = "C2"
            ElseIf (currentDeckLocation = "A4") Or (currentDeckLocation = "A5") Or (currentDeckLocation = "B4") Or (currentDeckLocation = "B5") Then
                recLocAtVisDeckLoc = "A4"
            ElseIf (currentDeckLocation = "C4") Or (currentDeckLocation = "C5") Or (currentDeckLocation = "D4") Or (currentDeckLocation = "D5") Then
                recLocAtVisDeckLoc = "C4"
            End If

            If (currentDeckLocation = "A2") Or (currentDeckLocation = "C2") Or (currentDeckLocation = "A4") Or (currentDeckLocation = "C4") Then
                errorLoc = 0
            ElseIf (currentDeckLocation = "B2") Or (currentDeckLocation = "D2") Or (currentDeckLocation = "B4") Or (currentDeckLocation = "D4") Then
                errorLoc = 1
            ElseIf (currentDeckLocation = "A3") Or (currentDeckLocation = "C3") Or (currentDeckLocation = "A5") Or (currentDeckLocation = "C5") Then
                errorLoc = 2
            ElseIf (currentDeckLocation = "B3") Or (currentDeckLocation = "B5") Or (currentDeckLocation = "D3") Or (currentDeckLocation = "D5") Then
                errorLoc = 3
            End If

            Me.SetGlobalVariableValue("g_VisionOKToProceed_SingleLocation", True)

            Dim kOKToProceed As Boolean = True
            For Each _vFeaRes As CVisionFeature In _visionFeatureResults
                If (_vFeaRes.Feature = "Rec") And (_vFeaRes.DeckLocation = recLocAtVisDeckLoc) And _vFeaRes.ErrorFlag Then
                    If _vFeaRes.RR.errors(errorLoc) Then
                        Me.SetGlobalVariableValue("g_VisionOKToProceed_SingleLocation", False)
                        kOKToProceed = False
                    End If
                End If
            Next

            ' Once the location is allowed, camera brightness is set, and
            ' g_VisionSingleLocation_HasRiser is True for every location type except PlateLocator.
            If kOKToProceed Then
                VisionSetCameraPropertiesBasedOnDeckLoc()

                majorStep = CInt(Me.GetGlobalVariableValue("g_MajorStep"))
                If Not m_DeckPopulation.DeckList(majorStep).DeckLayoutList(m_DeckPopulation.LookupDeckNumber(currentDeckLocation)).LocationType = eLocationType.PlateLocator Then
                    SetGlobalVariableValue("g_VisionSingleLocation_HasRiser", True)
                Else
                    SetGlobalVariableValue("g_VisionSingleLocation_HasRiser", False)
                End If
            End If
        Catch ex As Exception
            RaiseErrorFromVSTA(25, "Error in VisionOKToProceed_CheckSingleLocation()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every branch gives brightness 5, so the location does not change the value; it is still
    ''' pushed to the executor on each call.
    ''' </summary>
    Public Sub VisionSetCameraPropertiesBasedOnDeckLoc()
        Dim loc As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))

        If (loc = "A2") Or (loc = "A3") Or (loc = "A4") Then
            _brightness = 5
        ElseIf (loc = "B2") Or (loc = "B3") Or (loc = "B4") Then
            _brightness = 5
        ElseIf (loc = "C2") Or (loc = "C3") Or (loc = "C4") Then
            _brightness = 5
        Else
            _brightness = 5
        End If

        _vExec.Brightness = _brightness
    End Sub

    ''' <summary>
    ''' Returns Nothing both for a location unknown to the dictionary and for an empty one.
    ''' </summary>
    Private Function GetConsumableFromDict(ByVal deckLocation As String) As CConsumable
        Dim result As CConsumable = Nothing

        If _allDeckConsumablesDict.ContainsKey(deckLocation) Then
            result = _allDeckConsumablesDict(deckLocation)
        End If

        Return result
    End Function

    ''' <summary>
    ''' The first input field names the location set and completes the global name
    ''' g_VisionLighting_&lt;field&gt;, which must already hold R,G,B text. The quadrant text is
    ''' stored under the same name with Quads appended.
    ''' </summary>
    Public Sub VisionDoLightingEval()
        Try
            Dim params() As String = Split(MacroParameterInputs, ",")

            ' parse user parameters to determine which locations to evaluate
            Dim commaDelimLocations As String = params(0)

            Dim quads As String = String.Empty
            Dim goodLighting As String = String.Empty
            Dim lightingConditionsFromVisionDB As String

            _vExec.VisionDoLightingEvaluation(goodLighting, quads)

            ' The executor call is expected to fill goodLighting with R,G,B text; each channel is
            ' then converted with Convert.ToInt32.
            Dim commaDelimValsCurrentlyFound() As String = goodLighting.Split(","c)

            lightingConditionsFromVisionDB = CStr(GetGlobalVariableValue("g_VisionLighting_" & commaDelimLocations))

            Dim commaDelimValsFromDB() As String = lightingConditionsFromVisionDB.Split(","c)
            ' A stored red value of 0 counts as no earlier data, and the measurement is stored as
            ' is. Otherwise each channel is averaged with the stored one and rounded by CInt,
            ' which rounds halves to even: stored 100 and measured 109 give 104.5, stored as 104.
            Dim avgR As Integer = 0
            Dim avgG As Integer = 0
            Dim avgB As Integer = 0

            ' if no data exists in the database then store the captured data in the database
            If Convert.ToInt32(commaDelimValsFromDB(0)) = 0 Then
                avgR = Convert.ToInt32(commaDelimValsCurrentlyFound(0))
                avgG = Convert.ToInt32(commaDelimValsCurrentlyFound(1))
                avgB = Convert.ToInt32(commaDelimValsCurrentlyFound(2))
            Else
                avgR = CInt((Convert.ToInt32(commaDelimValsCurrentlyFound(0)) + Convert.ToInt32(commaDelimValsFromDB(0))) / 2)
                avgG = CInt((Convert.ToInt32(commaDelimValsCurrentlyFound(1)) + Convert.ToInt32(commaDelimValsFromDB(1))) / 2)
                avgB = CInt((Convert.ToInt32(commaDelimValsCurrentlyFound(2)) + Convert.ToInt32(commaDelimValsFromDB(2))) / 2)
            End If

            SetGlobalVariableValue("g_VisionLighting_" & commaDelimLocations, avgR.ToString & "," & avgG.ToString & "," & avgB.ToString)

            SetGlobalVariableValue("g_VisionLighting_" & commaDelimLocations & "Quads", quads)
        Catch ex As Exception
            RaiseErrorFromVSTA(26, "Error in VisionDoLightingEval()", ex.Message)
        End Try
    End Sub

    Public Sub VisionGetNumStackedConsumablesAtLocation()
        Try
            Dim loc As String = CStr(Me.GetGlobalVariableValue("g_VisionDeckLocation"))
            Dim numStackedConsumables As Integer = GetStackedConsumablesAtLocation(loc)
            SetGlobalVariableValue("g_VisionNumStackedConsumables", numStackedConsumables)
        Catch ex As Exception
            RaiseErrorFromVSTA(27, "Error in VisionGetNumStackedConsumablesAtLocation()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts tip-box tracking over: the next search rebuilds every entry from the layout and
    ''' starts from g_SpareTipBoxIndexHolderLocation. It also re-reads the sunken-deck setting.
    ''' </summary>
    Public Sub ResetTipBoxObject()
        m_DeckInfoList = Nothing
        m_DeckInfoList = New Dictionary(Of String, CDeckInfo)
        m_CurDeckInfo = Nothing
        m_IsSunkenDeckNGS = Convert.ToBoolean(Me.GetGlobalVariableValue("g_IsSunkenDeckNGS"))

    End Sub

    ''' <summary>
    ''' Picks the reserved tip box to use next and publishes it through UpdateMaestroVariables. The
    ''' pick is the box last used, or g_SpareTipBoxIndexHolderLocation at the start. Its neighbour
    ''' with the next number supplies the height that decides whether the pick is blocked. An empty
    ''' pick is dropped. A dropped or blocked pick, or one with no boxes left, is replaced by the
    ''' first usable entry in rows 0 and 1, and when none exists g_NumberOfReservedTipBox becomes 0.
    ''' </summary>
    Public Sub GetNextAvailableTipBoxLocation()

        ' Limits for neighbour pick heights. A value greater than a limit counts against the pick,
        ' so -70 exceeds -82.
        Dim UpperBoxLimit As Integer = -137
        Dim LowerBoxLimit As Integer = -82

        Dim StackingOffset As Integer = 18
        Dim DeckNumber As Integer
        Dim DeckID As String
        Dim LayoutName As String
        LayoutName = CStr(GetGlobalVariableValue("g_MainLayout"))

        UpdateDeckProperties(LayoutName)

        ' The message only informs and the method carries on; with an empty list the dictionary
        ' lookup that follows throws KeyNotFoundException, which nothing here catches.
        If m_DeckInfoList.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("No more reserved Tip Boxes remaining. Please replenish all Tip Box locations (A0, A1, B0, B1, C0, C1, D0, and D1. Click OK to continue.")
        End If

        If m_CurDeckInfo Is Nothing Then
            m_PickDeckID = CStr(GetGlobalVariableValue("g_SpareTipBoxIndexHolderLocation"))
        Else
            m_PickDeckID = m_CurDeckInfo.DeckID
        End If


        'Return back one deck location to get the height
        Dim DeckInfo As CDeckInfo = m_DeckInfoList(m_PickDeckID)
        ' The pick's box count comes from l_NumberOfTipBoxPerDeck, which UpdateMaestroVariables
        ' wrote on the previous call.
        DeckInfo.NumStackedPlates = CInt(GetLocalVariableValue("l_NumberOfTipBoxPerDeck"))
        ' The neighbour ID is the same letter with the number plus 1, so D0 gives D1 and A1 gives
        ' A2. The neighbour must exist in the list, which holds rows 0 to 5.
        DeckNumber = Convert.ToInt32(m_PickDeckID.Substring(1))

        Dim DeckLetter As String = m_PickDeckID.Remove(1).Trim()
        Dim CurDeckID As String = DeckLetter & (DeckNumber + 1)

        Dim CurDeckInfo As CDeckInfo = m_DeckInfoList(CurDeckID)
        Dim consumableHeight As Double

        If DeckInfo.IsEmpty = False Then

            CurDeckInfo.IsSunkenDeckNGS = m_IsSunkenDeckNGS
            consumableHeight = CurDeckInfo.PickZHeight
            If CurDeckInfo.ConsumableHeight = 0 Then
                CurDeckInfo.IsSunkenDeckNGS = m_IsSunkenDeckNGS
            End If

            ' Three stacked boxes, or a neighbour with consumable height 0, never conflict. With
            ' two boxes the neighbour's pick height is compared with -82: -70 conflicts, -90 does
            ' not, and exactly -82 leaves the flag as it was.
            If DeckInfo.NumStackedPlates = 3 Or CurDeckInfo.ConsumableHeight = 0 Then
                m_DeckInfoList(m_PickDeckID).IsConflict = False
            ElseIf DeckInfo.NumStackedPlates = 2 Then

                If consumableHeight > LowerBoxLimit Then
                    m_DeckInfoList(m_PickDeckID).IsConflict = True

                ElseIf consumableHeight < LowerBoxLimit Then

                    m_DeckInfoList(m_PickDeckID).IsConflict = False

                End If

            ElseIf DeckInfo.NumStackedPlates = 1 Then

                ' With one box, D0 is judged by D2's pick height lowered by 18: D2 at -60 gives
                ' -78, above -82, so no error, while -70 gives -88, an error. Any other pick
                ' conflicts when its neighbour's pick height is above -137, such as -120.
                Dim IsContainError As Boolean = False
                'See if the pick deck is over 10 degree offset
                If m_PickDeckID.Equals("D0") Then
                    Dim DDeckInfo As CDeckInfo = m_DeckInfoList("D2")
                    Dim DpickZPosition As Double
                    Dim DHeight As Double = DDeckInfo.ConsumableHeight
                    DpickZPosition = DDeckInfo.PickZHeight + (0 - StackingOffset)
                    If DpickZPosition < LowerBoxLimit Then
                        IsContainError = True

                    ElseIf DpickZPosition > LowerBoxLimit Then
                        IsContainError = False

                    End If

                Else
                    If consumableHeight > UpperBoxLimit Then
                        IsContainError = True
                    ElseIf consumableHeight < UpperBoxLimit Then
                        IsContainError = False
                    End If

                End If

                m_DeckInfoList(m_PickDeckID).IsConflict = IsContainError

            End If

            ' A non-empty pick becomes the current box for the next call, whether or not it
            ' conflicts.
            m_CurDeckInfo = DeckInfo

        Else

            ' An empty pick is removed, and the fallback below looks for a replacement.
            m_DeckInfoList.Remove(m_PickDeckID)

        End If

        ' Fallback search for the first entry in row 0 or 1 that has no conflict and still has
        ' boxes, also taken for an empty pick dropped above. GenerateDeckList inserts A1 to D1
        ' before A0 to D0, so row 1 comes first in enumeration.
        If Not m_DeckInfoList.ContainsKey(m_PickDeckID) OrElse (m_DeckInfoList(m_PickDeckID).IsConflict = True Or m_DeckInfoList(m_PickDeckID).NumStackedPlates = 0) Then
            Dim InitialTipBoxLoc As String = m_PickDeckID

            ' The ContainsKey test runs first with OrElse because an entry removed above would
            ' make direct indexing throw. Only rows 0 and 1 qualify here, and the first match ends
            ' the loop, leaving DeckInfo on that entry for UpdateMaestroVariables.
            For Each Pair As KeyValuePair(Of String, CDeckInfo) In m_DeckInfoList
                DeckInfo = Pair.Value

                DeckNumber = Convert.ToInt32(DeckInfo.DeckID.Substring(1))
                If DeckNumber < 2 And DeckInfo.IsConflict = False And DeckInfo.NumStackedPlates > 0 Then

                    m_PickDeckID = DeckInfo.DeckID
                    DeckNumber = Convert.ToInt32(m_PickDeckID.Substring(1))
                    DeckLetter = m_PickDeckID.Remove(1).Trim()
                    CurDeckID = DeckLetter & (DeckNumber + 1)

                    CurDeckInfo = m_DeckInfoList(CurDeckID)
                    consumableHeight = CurDeckInfo.PickZHeight

                    m_CurDeckInfo = DeckInfo

                    Exit For
                End If

            Next

            ' An unchanged ID means no entry qualified, since the original pick had already failed
            ' the test; no reserved box is left.
            If InitialTipBoxLoc.Equals(m_PickDeckID) Then
                Me.SetGlobalVariableValue("g_NumberOfReservedTipBox", 0)
                m_CurDeckInfo = Nothing
            Else
                UpdateMaestroVariables(m_PickDeckID, DeckInfo.NumStackedPlates)

            End If


        Else
            UpdateMaestroVariables(m_PickDeckID, DeckInfo.NumStackedPlates)

        End If

    End Sub

    ''' <summary>
    ''' Publishes m_PickDeckID rather than the curDeckID argument. Row-0 picks get a Y offset of 143
    ''' in g_ReservedTipBoxYOffset and all others 0. The index holder location is always the row-1
    ''' ID of the same letter, so C0 gives C1 with offset 143 and B1 gives B1 with offset 0. The box
    ''' count goes to l_NumberOfTipBoxPerDeck.
    ''' </summary>
    Private Sub UpdateMaestroVariables(ByVal curDeckID As String, ByVal numStacked As Integer)


        Const StackingOffset = 18
        Dim DeckNumber As Integer
        Dim StackOffset As Integer = 143
        Dim DeckLetter As String
        Dim newDeckID As String

        DeckNumber = Convert.ToInt32(m_PickDeckID.Substring(1))

        If m_PickDeckID.Trim = "A0" Or m_PickDeckID.Trim = "B0" _
            Or m_PickDeckID.Trim = "C0" Or m_PickDeckID.Trim = "D0" Then

            Me.SetGlobalVariableValue("g_ReservedTipBoxYOffset", StackOffset)
        Else
            Me.SetGlobalVariableValue("g_ReservedTipBoxYOffset", 0)
        End If

        If DeckNumber = 0 Then
            DeckNumber = DeckNumber + 1
        End If
        DeckLetter = m_PickDeckID.Remove(1).Trim()

        newDeckID = DeckLetter & DeckNumber


        Me.SetGlobalVariableValue("g_SpareTipBoxIndexHolderLocation", newDeckID)
        Me.SetLocalVariableValue("l_NumberOfTipBoxPerDeck", numStacked)

    End Sub

    ''' <summary>
    ''' Adds one entry per letter A to D for each number from upperLimit down to lowLimit, so the
    ''' call (1, 0) adds A1, B1, C1, D1, A0, B0, C0, D0. Each entry starts with
    ''' g_NumberOfTipBoxPerDeck boxes. Add throws on an existing key, so this is called only while
    ''' the list is empty.
    ''' </summary>
    Private Sub GenerateDeckList(ByVal upperLimit As Integer, ByVal lowLimit As Integer, ByVal layout As String)

        Dim DeckList As ArrayList = New ArrayList()
        DeckList.Add("A")
        DeckList.Add("B")
        DeckList.Add("C")
        DeckList.Add("D")
        Dim rowNumString As String
        Dim colNumString As String


        Dim Letter As String
        Dim StackedPlate As Integer
        Dim NumCol As Integer = 0
        Dim MaxTipBoxPerDeck As Integer = CInt(GetGlobalVariableValue("g_NumberOfTipBoxPerDeck"))
        Dim TaughtCoordinates As New CCoordinate
        Dim TipHeight As Double
        Dim Column0Height As Double
        Dim StackingOffset As Double

        For colNum As Integer = upperLimit To lowLimit Step -1

            For Each Letter In DeckList

                rowNumString = colNum
                colNumString = Letter & rowNumString

                Dim deckInfo As CDeckInfo = New CDeckInfo(colNumString)

                GetDeckInfo(colNumString, layout, StackedPlate, TipHeight, TaughtCoordinates)


                deckInfo.NumStackedPlates = MaxTipBoxPerDeck
                deckInfo.LayoutName = layout
                deckInfo.DeckNumber = NumCol

                ' Row-0 entries take A1's height instead of their own. This works because A1 is
                ' added before any row-0 entry in the (1, 0) order; before A1 is seen,
                ' Column0Height is 0.
                If colNumString = "A0" Or colNumString = "B0" Or colNumString = "C0" Or colNumString = "D0" Then
                    TipHeight = Column0Height
                End If

                deckInfo.ConsumableHeight = TipHeight

                If colNumString = "A1" Then
                    Column0Height = TipHeight
                End If

                ' A location whose taught Z is 0 takes A1's taught position, which is saved below
                ' when A1 is processed.
                If TaughtCoordinates.ZCoordinate = 0 And Not m_TaughtCoordinateOnColumn0 Is Nothing Then
                    TaughtCoordinates.ZCoordinate = m_TaughtCoordinateOnColumn0.ZCoordinate
                    TaughtCoordinates.YCoordinate = m_TaughtCoordinateOnColumn0.YCoordinate
                    TaughtCoordinates.XCoordinate = m_TaughtCoordinateOnColumn0.XCoordinate
                End If

                deckInfo.TaughtCoordinate = TaughtCoordinates
                If m_DeckInfoList Is Nothing Then
                    m_DeckInfoList = New Dictionary(Of String, CDeckInfo)

                End If

                m_DeckInfoList.Add(colNumString, deckInfo)

                If colNumString = "A1" Then
                    m_TaughtCoordinateOnColumn0 = New CCoordinate

                    m_TaughtCoordinateOnColumn0.ZCoordinate = TaughtCoordinates.ZCoordinate
                    m_TaughtCoordinateOnColumn0.YCoordinate = TaughtCoordinates.YCoordinate
                    m_TaughtCoordinateOnColumn0.XCoordinate = TaughtCoordinates.XCoordinate

                End If

                ' The running count restarts at 0 on each call, so entries from the (5, 2) call
                ' are numbered from 0 again.
                NumCol = NumCol + 1

            Next
        Next colNum

    End Sub

    ''' <summary>
    ''' Finds the deck variable at deckLoc in the layout, then the database height of the consumable
    ''' with that name, or 0 when there is none. deckLoc's taught MainArray position goes into
    ''' taughtCoordinate, which is set to all zeros when the host call throws; taughtCoordinate must
    ''' not be Nothing.
    ''' </summary>
    Private Sub GetDeckInfo(ByVal deckLoc As String, ByVal deckLayout As String, ByRef numStacked As Integer, ByRef consumableHeight As Double, ByRef taughtCoordinate As CCoordinate)
        Dim VarID As String = String.Empty

        VarID = GetDeckVarIDAtLocation(deckLoc, deckLayout)

        If m_MasterConsumablesList Is Nothing Then

            consumablesAPI = New clsConsumablesAPI
            consumablesAPI.Get_All_Consumables(m_MasterConsumablesList)
        End If
        Dim consumable As clsConsumable = GetMasterConsumable(VarID)
        If Not consumable Is Nothing Then
            consumableHeight = consumable.Height
        Else
            consumableHeight = 0
        End If

        Dim xpos As Double = 0
        Dim ypos As Double = 0
        Dim zpos As Double = 0
        Try
            GetTaughtPosition(deckLoc, "MainArray", xpos, ypos, zpos)
            taughtCoordinate.XCoordinate = CSng(xpos)
            taughtCoordinate.YCoordinate = CSng(ypos)
            taughtCoordinate.ZCoordinate = CSng(zpos)
        Catch ex As Exception
            taughtCoordinate.XCoordinate = 0
            taughtCoordinate.YCoordinate = 0
            taughtCoordinate.ZCoordinate = 0
        End Try

    End Sub

    ''' <summary>
    ''' Builds the list when it is Nothing or empty: rows 1 and 0 first, then rows 5 down to 2.
    ''' Existing entries are then refreshed so each pick sees the current deck state.
    ''' </summary>
    Private Sub UpdateDeckProperties(ByVal layout As String)

        Dim ColNum As Integer = 0
        Dim confirmCoord As New CCoordinate


        If m_DeckInfoList Is Nothing Then
            GenerateDeckList(1, 0, layout)
            GenerateDeckList(5, 2, layout)
        ElseIf m_DeckInfoList.Count = 0 Then
            GenerateDeckList(1, 0, layout)
            GenerateDeckList(5, 2, layout)
        End If


        ' Rows 2 to 5 get fresh heights from the layout. In rows 0 and 1, only the current box's
        ' entry changes, taking its count from l_NumberOfTipBoxPerDeck.
        For Each pair As KeyValuePair(Of String, CDeckInfo) In m_DeckInfoList

            Dim deckInfo As CDeckInfo = pair.Value
            Dim DeckNumber As Integer = Convert.ToInt32(deckInfo.DeckID.Substring(1))
            Dim DeckLetter As String

            If DeckNumber > 1 Then
                Dim stacked As Integer
                Dim TipHeight As Double

                GetDeckInfo(deckInfo.DeckID, deckInfo.LayoutName, stacked, TipHeight, confirmCoord)

                deckInfo.NumStackedPlates = stacked
                deckInfo.ConsumableHeight = TipHeight
            Else

                If Not m_CurDeckInfo Is Nothing Then
                    If m_CurDeckInfo.DeckID = deckInfo.DeckID Then
                        deckInfo.NumStackedPlates = CInt(GetLocalVariableValue("l_NumberOfTipBoxPerDeck"))

                    End If
                End If

            End If
        Next pair

    End Sub


#End Region


End Class
