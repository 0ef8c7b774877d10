Imports System.IO

''' <summary>
''' Shows the pages of screen g_ScreenName under CommonApplicationData\g_ThisApplicationScreensPath
''' as frmDeckSetupScreen does, with Continue (OK) and Cancel (Cancel).
''' </summary>
Public Class LEXdlg_Picture_presentation_dialog
    Inherits frmDeckSetupScreen

    Public Sub New(ByVal host As Maestro)
        m_AbortButton.Text = "Cancel"
        SetUserScreen(CStr(host.GetGlobalVariableValue("g_ScreenName")),
                      Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                   CStr(host.GetGlobalVariableValue("g_ThisApplicationScreensPath"))),
                      host.CurrentApplicationName)
    End Sub
End Class
