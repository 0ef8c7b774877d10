''' <summary>
''' One page of an application screen: a deck picture with its description. ImagePageNumber is
''' the N of PictureN.jpg / TextN.txt.
''' </summary>
Public Class CImagePage
    Public Property DBID As String
    Public Property AppName As String
    Public Property Description As String
    Public Property ImageFile As String
    Public Property ImagePageNumber As Integer
    Public Property DeckImage As Image
    Public Property DeckID As String
    ''' <summary>True when the page must be written to the database.</summary>
    Public Property ImagePageChanged As Boolean
End Class
