''' <summary>
''' One deck position as GetNextAvailableTipBoxLocation judges it: what stands there, how high its
''' top is and whether picking a tip box there conflicts with the position one row higher.
''' </summary>
Public Class CDeckInfo
    Private m_TaughtCoordinate As New CCoordinate

    Public Sub New(ByVal deckID As String)
        Me.DeckID = deckID
    End Sub

    ''' <summary>The position name, for example C1.</summary>
    Public Property DeckID As String
    Public Property LayoutName As String
    Public Property DeckNumber As Integer
    Public Property NumStackedPlates As Integer
    ''' <summary>Height of the consumable at the position; 0 when nothing stands there.</summary>
    Public Property ConsumableHeight As Double
    Public Property IsSunkenDeckNGS As Boolean
    Public Property IsConflict As Boolean

    ''' <summary>
    ''' The taught MainArray position. Setting it keeps a copy of the values, because
    ''' GenerateDeckList hands every entry the same CCoordinate and goes on changing it.
    ''' </summary>
    Public Property TaughtCoordinate As CCoordinate
        Get
            Return m_TaughtCoordinate
        End Get
        Set(ByVal value As CCoordinate)
            m_TaughtCoordinate = New CCoordinate With {.XCoordinate = value.XCoordinate, .YCoordinate = value.YCoordinate, .ZCoordinate = value.ZCoordinate}
        End Set
    End Property

    ''' <summary>No consumable stands at the position.</summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return ConsumableHeight = 0
        End Get
    End Property

    ''' <summary>
    ''' The Z at the top of what stands at the position: taught Z plus consumable height. A taught Z
    ''' of -180 with a 44 high deep-well plate gives -136.
    ''' </summary>
    Public ReadOnly Property PickZHeight As Double
        Get
            Return m_TaughtCoordinate.ZCoordinate + ConsumableHeight
        End Get
    End Property
End Class
