''' <summary>
''' Only the field Maestro.confirmationDialog names this dialog; the start confirmation is shown
''' with LEXdlg_Work_dialog.
''' </summary>
Public Class LEXdlg_Confirmation_dialog
    Inherits Form
End Class
