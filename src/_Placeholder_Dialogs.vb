' PLACEHOLDER: delete when the real classes land.
Public Class LEXdlg_Work_dialog
    Inherits Form
    Public LEXrtb_workDlg_Textpane_Upper As New RichTextBox
    Public LEXrtb_workDlg_Textpane_Lower As New RichTextBox
    Public ContinueButtonVisibility, CancelButtonVisibility As Boolean
    Public ContinueButtonText, CancelButtonText, PanelSingleLineText, LowerPanelText As String
    Public Sub New(host As Maestro)
    End Sub
    Public Sub SetTextOfLowerRTFBox(rtf As String)
    End Sub
End Class
Public Class LEXdlg_Initial_dialog
    Inherits Form
    Public lbl_ReleaseID As New Label
    Public Sub New(text As String)
    End Sub
End Class
Public Class LEXdlg_Picture_presentation_dialog
    Inherits Form
    Public Sub New(host As Maestro)
    End Sub
End Class
Public Class LEXdlg_Confirmation_dialog
    Inherits Form
End Class
Public Class LEXdlg_Delay_Time_dialog
    Inherits Form
    Public TimeRemain, DelayTimeTitle As String
    Public StopDelay As Boolean
End Class
Public Class DlgSampleSetup
    Inherits Form
    Public SampleColumn As Integer
    Public IsPreBroadcastAdapters As Boolean
End Class
Public Class frmDeckSetup
    Inherits Form
    Public IsAbort As Boolean
    Public Sub New(appName As String)
    End Sub
End Class
Public Class frmDeckSetupScreen
    Inherits Form
    Public IsAbort As Boolean
    Public Sub SetUserScreen(screenName As String, folder As String, appName As String)
    End Sub
End Class
Public Class CImagePage
    Public DBID, AppName, Description, ImageFile, DeckID As String
    Public ImagePageNumber As Integer
    Public DeckImage As Image
    Public ImagePageChanged As Boolean
End Class
Public Class CAppDBData
    Public Function CheckImageByAppname(appName As String) As Boolean
        Return True
    End Function
    Public Sub PushImagePageObjectsToDB(pages As List(Of CImagePage))
    End Sub
End Class
