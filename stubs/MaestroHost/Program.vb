' Stand-in for the macro host's runner: loads a macro assembly and runs a protocol file against it,
' one line at a time (see README.md for the lines).
Imports System.Reflection
Imports CaliperLifeSciences.VSTA.MaestroMacroHost

Namespace MaestroHost
    Public Module Program
        <STAThread>
        Public Function Main(args() As String) As Integer
            If args.Length < 2 Then
                Console.Error.WriteLine("usage: MaestroHost.exe MACRO_DLL PROTOCOL_FILE")
                Return 2
            End If
            Dim macroType As Type = Assembly.LoadFrom(args(0)).GetTypes().First(
                Function(t) t.GetCustomAttributes(GetType(Microsoft.VisualStudio.Tools.Applications.Contract.EntryPointAttribute), False).Length > 0)
            Dim app As Application = CType(Activator.CreateInstance(macroType, New Object() {Nothing}), Application)
            For Each line As String In File.ReadAllLines(args(1))
                Console.WriteLine("> " & line)
                Try
                    Execute(app, line)
                Catch ex As Exception
                    Console.WriteLine("EXCEPTION: " & If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex).Message)
                End Try
            Next
            Return 0
        End Function

        ''' <summary>Runs one protocol line against app.</summary>
        Public Sub Execute(app As Application, line As String)
            line = line.Trim()
            If line = String.Empty OrElse line.StartsWith("#") Then Return
            Dim word As String = line.Split(" "c)(0)
            Dim rest As String = line.Substring(word.Length).Trim()
            Dim name As String = rest.Split(" "c)(0)
            Dim value As String = If(rest.Contains("="), rest.Substring(rest.IndexOf("="c) + 1).Trim(), String.Empty)
            Select Case word.ToLowerInvariant()
                Case "global" : app.Globals(name) = value
                Case "local" : app.Locals(name) = value
                Case "param" : app.Parameters(name) = value
                Case "property" : app.Properties(name) = value
                Case "application" : app.CurrentApplicationName = rest
                Case "taught"
                    Dim parts() As String = rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    app.TaughtPositions(parts(0) & " " & parts(1)) = parts.Skip(2).Select(Function(p) Double.Parse(p, Globalization.CultureInfo.InvariantCulture)).ToArray()
                Case "deck"
                    If Not app.Layouts.ContainsKey(name) Then app.Layouts(name) = New Dictionary(Of String, Application.DeckMaterial)
                    If value = String.Empty Then Return
                    Dim location As String = rest.Substring(name.Length, rest.IndexOf("="c) - name.Length).Trim()
                    Dim consumableName As String = value.Split(","c)(0).Trim()
                    Dim database() As CaliperLifeSciences.Shared.Consumables.clsConsumable = Nothing
                    Call New CaliperLifeSciences.Shared.Consumables.clsConsumablesAPI().Get_All_Consumables(database)
                    Dim consumable = database.FirstOrDefault(Function(c) c IsNot Nothing AndAlso c.ConsumableName = consumableName)
                    If consumable Is Nothing Then Throw New ArgumentException("Consumable '" & consumableName & "' is not in the consumables database.")
                    app.AddDeckMaterialToNamedLayout(location, consumable, value.Substring(value.IndexOf(","c) + 1).Trim(), name)
                Case "scene" : Camera.Of(app).SetScene(rest)
                Case "run"
                    app.MacroParameterInputs = rest.Substring(name.Length).Trim()
                    Dim macro As MethodInfo = app.GetType().GetMethod(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase, Nothing, Type.EmptyTypes, Nothing)
                    If macro Is Nothing Then Throw New ArgumentException("No macro named " & name & ".")
                    macro.Invoke(app, Nothing)
                Case "print"
                    Console.WriteLine(name & " = " & Convert.ToString(If(app.Locals.ContainsKey(name), app.GetLocalVariableValue(name), app.GetGlobalVariableValue(name)), Globalization.CultureInfo.InvariantCulture))
                Case "show"
                    For Each entry In app.Layouts(name).OrderBy(Function(e) e.Key)
                        Console.WriteLine(entry.Key & ": " & entry.Value.PlateName & ", " & entry.Value.Consumable.ConsumableName & ", " & entry.Value.NumStacked & " stacked")
                    Next
                Case Else
                    Throw New ArgumentException("Unknown protocol line: " & line)
            End Select
        End Sub
    End Module
End Namespace
