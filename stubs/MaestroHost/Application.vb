' Stand-in for the robot's macro host: the base class of a macro class, holding the protocol's
' variables, host properties, taught positions and named deck layouts.
Namespace CaliperLifeSciences.VSTA.MaestroMacroHost
    Public Class Application
        Public Enum eAlarmManagerMode
            LogOnly = 0
            ShowPopup = 1
        End Enum

        ''' <summary>What stands at one location of a deck layout.</summary>
        Public Class DeckMaterial
            Public PlateName As String
            Public Consumable As clsConsumable
            Public Description As String
            Public NumStacked As Integer
        End Class

        Public ReadOnly Globals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Locals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Taught positions keyed by "LOCATION ARRAY": X, Y, Z.</summary>
        Public ReadOnly TaughtPositions As New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Named deck layouts, each keyed by location (A0 to D5).</summary>
        Public ReadOnly Layouts As New Dictionary(Of String, Dictionary(Of String, DeckMaterial))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Every error raised through RaiseErrorFromVSTA, as "code source: message".</summary>
        Public ReadOnly Errors As New List(Of String)

        Public Property MacroParameterInputs As String = String.Empty
        Public Property AlarmManagerMode As eAlarmManagerMode = eAlarmManagerMode.LogOnly
        Public Property HostWindow As IWin32Window
        Public Property CurrentApplicationName As String = String.Empty

        Public Sub New(initArgs As System.AddIn.Contract.Collections.IRemoteArgumentArrayContract)
            OnStartup()
            FinishInitialization()
        End Sub

        Protected Overridable ReadOnly Property PrimaryCookie As String
            Get
                Return String.Empty
            End Get
        End Property

        Protected Overridable Sub OnStartup()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnShutdown()
        End Sub

        Private Shared Function Read(variables As Dictionary(Of String, Object), name As String) As Object
            If Not variables.ContainsKey(name) Then Throw New ArgumentException("Variable '" & name & "' is not defined.")
            Return variables(name)
        End Function

        Private Shared Sub Write(variables As Dictionary(Of String, Object), name As String, value As Object)
            Read(variables, name)
            variables(name) = value
        End Sub

        Public Function GetGlobalVariableValue(name As String) As Object
            Return Read(Globals, name)
        End Function

        Public Sub SetGlobalVariableValue(name As String, value As Object)
            Write(Globals, name, value)
        End Sub

        Public Function GetLocalVariableValue(name As String) As Object
            Return Read(Locals, name)
        End Function

        Public Sub SetLocalVariableValue(name As String, value As Object)
            Write(Locals, name, value)
        End Sub

        Public Function GetParameterVariableValue(name As String) As Object
            Return Read(Parameters, name)
        End Function

        Public Sub RaiseErrorFromVSTA(code As Integer, source As String, message As String)
            Dim text As String = code & " " & source & ": " & message
            Errors.Add(text)
            Console.Error.WriteLine("ERROR " & text)
            If AlarmManagerMode = eAlarmManagerMode.ShowPopup Then
                MessageBox.Show(HostWindow, message, source, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Sub

        Public Function QueryMaestroProperty(name As String, defaultValue As String) As String
            If Properties.ContainsKey(name) Then Return Properties(name)
            Return defaultValue
        End Function

        Public Sub GetTaughtPosition(location As String, arrayName As String, ByRef x As Double, ByRef y As Double, ByRef z As Double)
            Dim key As String = location & " " & arrayName
            If Not TaughtPositions.ContainsKey(key) Then Throw New ArgumentException("Position " & key & " is not taught.")
            x = TaughtPositions(key)(0)
            y = TaughtPositions(key)(1)
            z = TaughtPositions(key)(2)
        End Sub

        Public Function NewConsumable() As clsConsumable
            Return New clsConsumable()
        End Function

        Private Function Layout(layoutName As String) As Dictionary(Of String, DeckMaterial)
            If Not Layouts.ContainsKey(layoutName) Then Throw New ArgumentException("Deck layout '" & layoutName & "' does not exist.")
            Return Layouts(layoutName)
        End Function

        Public Sub AddDeckMaterialToNamedLayout(location As String, consumable As clsConsumable, plateName As String, layoutName As String,
                                                Optional description As String = "", Optional numStacked As Integer = 1)
            Layout(layoutName)(location) = New DeckMaterial With {.PlateName = plateName, .Consumable = consumable, .Description = description, .NumStacked = numStacked}
        End Sub

        Public Sub RemoveDeckMaterial(location As String, layoutName As String)
            Layout(layoutName).Remove(location)
        End Sub

        ''' <summary>The consumable name at location, "" when it is empty.</summary>
        Public Function GetDeckVarIDAtLocation(location As String, layoutName As String) As String
            Dim material As DeckMaterial = Nothing
            If Layout(layoutName).TryGetValue(location, material) Then Return material.Consumable.ConsumableName
            Return String.Empty
        End Function
    End Class
End Namespace
