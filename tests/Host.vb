Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

' Under Mono a modal dialog disables the forms of every thread, and WhenShown(Of Form) takes any
' open form, so dialog tests of different classes must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Joins Maestro to the host stand-in as the runner does, and drives the dialogs it opens.</summary>
Public Module Host
    ''' <summary>A new Maestro with the protocol lines run against it.</summary>
    Public Function NewMaestro(ParamArray lines() As String) As Maestro
        Dim app As New Maestro(Nothing)
        Run(app, lines)
        Return app
    End Function

    Public Sub Run(app As Maestro, ParamArray lines() As String)
        For Each line As String In lines
            MaestroHost.Program.Execute(app, line)
        Next
    End Sub

    ''' <summary>
    ''' Runs action on the first open form of type T, on this thread, once the dialog that the next
    ''' call opens is shown. A timer of this thread's message loop finds it.
    ''' </summary>
    Public Sub WhenShown(Of T As Form)(action As Action(Of T))
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim form As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                                   If form Is Nothing Then Return
                                   timer.Dispose()
                                   action(form)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Clicks the button of form whose text is text.</summary>
    Public Sub Click(form As Form, text As String)
        FindAll(Of Button)(form).First(Function(b) b.Text = text).PerformClick()
    End Sub

    Public Function FindAll(Of T As Control)(parent As Control) As IEnumerable(Of T)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) FindAll(Of T)(c).Concat(If(TypeOf c Is T, {CType(c, T)}, {})))
    End Function
End Module
