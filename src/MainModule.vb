Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

Namespace Global.DeckConfirmation
    ''' <summary>
    ''' Joins the deck confirmation classes to the host: InitializeDeckData and
    ''' DisplayDeckConfirmationScreen set _maestro to the Maestro that called them.
    ''' </summary>
    Public Module MainModule
        Public _maestro As Maestro
    End Module
End Namespace
