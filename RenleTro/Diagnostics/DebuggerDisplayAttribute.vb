Namespace Diagnostics

    ''' <summary>Names how a debugger shows an instance, as System.Diagnostics.DebuggerDisplayAttribute does.</summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct, Inherited:=False)> _
    Public NotInheritable Class DebuggerDisplayAttribute : Inherits Attribute
        Public ReadOnly Value As String

        Public Sub New(ByVal value As String)
            Me.Value = value
        End Sub
    End Class

End Namespace
