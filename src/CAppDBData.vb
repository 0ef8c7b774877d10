Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Screen pages in the SQL Server database of My.Settings.SQLDBConn, table ImagePage (DBID,
''' AppName, Description, ImageFile, ImagePageNumber, DeckImage as JPEG bytes, DeckID).
''' </summary>
Public Class CAppDBData

    ''' <summary>True when the database already holds pages of appName.</summary>
    Public Function CheckImageByAppname(ByVal appName As String) As Boolean
        Using conn As New SqlConnection(My.Settings.SQLDBConn)
            Dim cmd As New SqlCommand("SELECT COUNT(*) FROM ImagePage WHERE AppName = @AppName", conn)
            cmd.Parameters.AddWithValue("@AppName", appName)
            conn.Open()
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>Inserts the pages whose ImagePageChanged is set.</summary>
    Public Sub PushImagePageObjectsToDB(ByVal pages As List(Of CImagePage))
        Using conn As New SqlConnection(My.Settings.SQLDBConn)
            conn.Open()
            For Each page As CImagePage In pages.Where(Function(p) p.ImagePageChanged)
                Dim jpeg As New MemoryStream()
                page.DeckImage.Save(jpeg, ImageFormat.Jpeg)
                Dim cmd As New SqlCommand("INSERT INTO ImagePage (DBID, AppName, Description, ImageFile, ImagePageNumber, DeckImage, DeckID) " &
                                          "VALUES (@DBID, @AppName, @Description, @ImageFile, @ImagePageNumber, @DeckImage, @DeckID)", conn)
                cmd.Parameters.AddWithValue("@DBID", page.DBID)
                cmd.Parameters.AddWithValue("@AppName", page.AppName)
                cmd.Parameters.AddWithValue("@Description", page.Description)
                cmd.Parameters.AddWithValue("@ImageFile", page.ImageFile)
                cmd.Parameters.AddWithValue("@ImagePageNumber", page.ImagePageNumber)
                cmd.Parameters.AddWithValue("@DeckImage", jpeg.ToArray())
                cmd.Parameters.AddWithValue("@DeckID", page.DeckID)
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub
End Class
