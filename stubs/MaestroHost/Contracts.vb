' Stand-in for the host's add-in contracts (System.AddIn.Contract and the VSTA contract library),
' which Mono does not have: only the names the macros use.
Namespace System.AddIn.Contract.Collections
    Public Interface IRemoteArgumentArrayContract
    End Interface
End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications.Contract
    ''' <summary>Marks the class the host creates when it loads the macro assembly.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class EntryPointAttribute
        Inherits Attribute
        Public ReadOnly Property Index As Integer
        Public Sub New(index As Integer)
            Me.Index = index
        End Sub
    End Class
End Namespace
