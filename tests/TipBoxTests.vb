Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

''' <summary>
''' Reserved tip boxes. Tip boxes (58.5 high) stand in A1 to C1, taught at Z -200, so their
''' tops are at -141.5; D1 is empty. Row 2 tops: A2 BioRad96PCR -180 + 16.1 = -163.9, B2 DeepWell96
''' -180 + 44 = -136 (above -137), C2 DeepWell96 on a raised position -120 + 44 = -76 (above -82),
''' D2 Reservoir4Well -180 + 31.4 = -148.6.
''' </summary>
Public Class TipBoxTests
    Private Shared Function Deck(ParamArray lines() As String) As Maestro
        Dim app As Maestro = NewMaestro("global g_MainLayout = MainLayout", "global g_NumberOfTipBoxPerDeck = 3", "global g_SpareTipBoxIndexHolderLocation = A1",
                                        "global g_ReservedTipBoxYOffset = -1", "global g_NumberOfReservedTipBox = 8", "global g_IsSunkenDeckNGS = False",
                                        "local l_NumberOfTipBoxPerDeck = 1", "deck MainLayout", "deck MainLayout A1 = TipBox150ul, Tips A1",
                                        "deck MainLayout B1 = TipBox150ul, Tips B1", "deck MainLayout C1 = TipBox150ul, Tips C1",
                                        "deck MainLayout A2 = BioRad96PCR, PCR", "deck MainLayout B2 = DeepWell96, DWP",
                                        "deck MainLayout C2 = DeepWell96, DWP", "deck MainLayout D2 = Reservoir4Well, Reservoir",
                                        "taught A1 MainArray 100 300 -200", "taught B1 MainArray 250 300 -200", "taught C1 MainArray 400 300 -200",
                                        "taught D1 MainArray 550 300 -200", "taught A2 MainArray 100 160 -180", "taught B2 MainArray 250 160 -180",
                                        "taught C2 MainArray 400 160 -120", "taught D2 MainArray 550 160 -180")
        Run(app, lines)
        Return app
    End Function

    ''' <summary>Runs GetNextAvailableTipBoxLocation and gives "holder/Y offset/boxes".</summary>
    Private Shared Function NextBox(app As Maestro, Optional holder As String = Nothing, Optional boxes As Integer = 1) As String
        If holder IsNot Nothing Then Run(app, "global g_SpareTipBoxIndexHolderLocation = " & holder)
        Run(app, "local l_NumberOfTipBoxPerDeck = " & boxes, "run GetNextAvailableTipBoxLocation")
        Return app.GetGlobalVariableValue("g_SpareTipBoxIndexHolderLocation") & "/" & app.GetGlobalVariableValue("g_ReservedTipBoxYOffset") & "/" & app.GetLocalVariableValue("l_NumberOfTipBoxPerDeck")
    End Function

    ''' <summary>A fresh pick: ResetTipBoxObject, then GetNextAvailableTipBoxLocation from holder.</summary>
    Private Shared Function Pick(app As Maestro, holder As String, boxes As Integer) As String
        Run(app, "run ResetTipBoxObject")
        Return NextBox(app, holder, boxes)
    End Function

    <Fact>
    Public Sub ResetTipBoxObject_ForgetsTheCurrentBoxAndRereadsTheDeck()
        Dim app As Maestro = Deck()
        Assert.Equal("A1/0/3", Pick(app, "C1", 2))
        ' A1 is now the current box, so the holder is not read. C2 gets a low plate (top -103.9).
        Run(app, "deck MainLayout C2 = BioRad96PCR, PCR")
        Assert.Equal("A1/0/2", NextBox(app, "C1", 2))
        Run(app, "run ResetTipBoxObject")
        Assert.Equal("C1/0/2", NextBox(app, "C1", 2))
    End Sub

    <Fact>
    Public Sub GetNextAvailableTipBoxLocation_PicksWithoutConflict()
        Dim app As Maestro = Deck()
        Assert.Equal("A1/0/1", Pick(app, "A1", 1))
        Assert.Equal(8, app.GetGlobalVariableValue("g_NumberOfReservedTipBox"))
    End Sub

    <Fact>
    Public Sub GetNextAvailableTipBoxLocation_FallsBackFromATallNeighbour()
        Dim app As Maestro = Deck()
        ' One box needs the neighbour's top below -137, two boxes below -82, three boxes nothing.
        Assert.Equal("A1/0/3", Pick(app, "B1", 1))
        Assert.Equal("B1/0/2", Pick(app, "B1", 2))
        Assert.Equal("C1/0/3", Pick(app, "C1", 3))
        Assert.Equal("A1/0/3", Pick(app, "C1", 2))
        ' The current box (A1) is judged again on the next call; in conflict, the fallback skips it.
        Run(app, "deck MainLayout A2 = DeepWell96, DWP")
        Assert.Equal("B1/0/3", NextBox(app, Nothing, 1))
    End Sub

    <Fact>
    Public Sub GetNextAvailableTipBoxLocation_PublishesARow0PickThroughRow1()
        Dim app As Maestro = Deck()
        ' C0 is judged by C1 (top -141.5), and published as C1 with Y offset 143.
        Assert.Equal("C1/143/2", Pick(app, "C0", 2))
        ' D0 next to an empty D1 never conflicts. Next to a box in D1 it is judged by D2 lowered
        ' by 18: -166.6 is below -82, a conflict.
        Assert.Equal("D1/143/1", Pick(app, "D0", 1))
        Run(app, "deck MainLayout D1 = TipBox150ul, Tips D1")
        Assert.Equal("A1/0/3", Pick(app, "D0", 1))
    End Sub

    <Fact>
    Public Sub GetNextAvailableTipBoxLocation_FallsBackFromAnEmptyPosition()
        Dim app As Maestro = Deck()
        Assert.Equal("A1/0/3", Pick(app, "D1", 2))
        Assert.Empty(app.Errors)
    End Sub

    <Fact>
    Public Sub GetNextAvailableTipBoxLocation_SetsNoneLeftWhenEveryBoxIsUsed()
        Dim app As Maestro = Deck("global g_NumberOfTipBoxPerDeck = 1", "deck MainLayout D1 = TipBox150ul, Tips D1", "run ResetTipBoxObject")
        ' Each call finds the current box used up (0 boxes) and moves on: row 1, then row 0.
        Dim picks As New List(Of String)
        For i As Integer = 1 To 8
            picks.Add(NextBox(app, Nothing, 0))
        Next
        Assert.Equal({"B1/0/1", "C1/0/1", "D1/0/1", "A1/143/1", "B1/143/1", "C1/143/1", "D1/143/1", "D1/143/0"}, picks)
        Assert.Equal(0, app.GetGlobalVariableValue("g_NumberOfReservedTipBox"))
    End Sub
End Class
