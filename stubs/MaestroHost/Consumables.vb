' Stand-in for the host's consumables library: the consumables database is Consumables.csv beside
' this assembly, one consumable a line, its header naming the fields it fills.
Imports System.Reflection

Namespace CaliperLifeSciences.VSTA.MaestroMacroHost
    ''' <summary>A consumable as it stands in a deck layout.</summary>
    Public Class clsConsumable
        Public ConsumableID As Integer
        Public ConsumableName As String = String.Empty
        Public ConsumableDescription As String = String.Empty
        Public Category As String = String.Empty
        Public Manufacturer As String = String.Empty
        Public BottomShape As String = String.Empty
        Public WellShape As String = String.Empty
        Public Color As String = String.Empty
        Public Density As Integer
        Public Rows As Integer
        Public Columns As Integer
        Public RowOffset As Double
        Public RowPitch As Double
        Public ColumnOffset As Double
        Public ColumnPitch As Double
        Public Height As Double
        Public Length As Double
        Public Width As Double
        Public InsideLength As Double
        Public InsideWidth As Double
        Public TopHeight As Double
        Public TopLength As Double
        Public TopWidth As Double
        Public WellsDepth As Double
        Public WellsDiameter As Double
        Public T2StackingHeight As Double
        Public T2StackingOffset As Double
        Public NotchUL As Boolean
        Public NotchLL As Boolean
        Public NotchUR As Boolean
        Public NotchLR As Boolean
    End Class
End Namespace

Namespace CaliperLifeSciences.Shared.Consumables
    ''' <summary>A consumable as the consumables database holds it.</summary>
    Public Class clsConsumable
        Inherits CaliperLifeSciences.VSTA.MaestroMacroHost.clsConsumable
        Public dVdH As Double
    End Class

    Public Class clsConsumablesAPI
        Public Shared ReadOnly DatabaseFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Consumables.csv")

        ''' <summary>Fills list with entries 1 to n; index 0 and index n + 1 stay empty.</summary>
        Public Sub Get_All_Consumables(ByRef list() As clsConsumable)
            Dim lines() As String = File.ReadAllLines(DatabaseFile).Where(Function(l) l.Trim <> String.Empty).ToArray()
            Dim fields() As String = lines(0).Split(","c)
            ReDim list(lines.Length)
            For i As Integer = 1 To lines.Length - 1
                Dim values() As String = lines(i).Split(","c)
                list(i) = New clsConsumable()
                For f As Integer = 0 To fields.Length - 1
                    Dim field As FieldInfo = GetType(clsConsumable).GetField(fields(f).Trim)
                    field.SetValue(list(i), Convert.ChangeType(values(f).Trim, field.FieldType, Globalization.CultureInfo.InvariantCulture))
                Next
            Next
        End Sub
    End Class
End Namespace
