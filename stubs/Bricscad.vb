' Stand-in for BricsCAD's .NET API: only the members that md_Commands calls. BricsCAD is a CAD
' system and is not rebuilt here; the editor writes to standard output.

Namespace Bricscad.ApplicationServices

    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property MainWindow As New Window
        Public Shared ReadOnly Property AcadApplication As Object = New Object
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As New Document
    End Class

    Public Class Document
        Public ReadOnly Property Editor As New EditorInput.Editor
    End Class

    Public Class Window
        ''' <summary>
        ''' A zero handle here, where BricsCAD gives its main window's real handle.
        ''' </summary>
        Public ReadOnly Property Handle As IntPtr = IntPtr.Zero
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Class Editor
        ''' <summary>
        ''' BricsCAD's WriteMessage also takes format arguments and writes to its command line; this
        ''' one prints the text unformatted to standard output.
        ''' </summary>
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object

        Public Sub New(typeCode As Short, Optional value As Object = Nothing)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub

        Public Shared Operator =(left As TypedValue, right As TypedValue) As Boolean
            Return left.TypeCode = right.TypeCode AndAlso Equals(left.Value, right.Value)
        End Operator

        Public Shared Operator <>(left As TypedValue, right As TypedValue) As Boolean
            Return Not left = right
        End Operator
    End Structure

    Public Class ResultBuffer
        Private ReadOnly values As TypedValue()

        Public Sub New(ParamArray values As TypedValue())
            Me.values = values
        End Sub

        Public Function AsArray() As TypedValue()
            Return values
        End Function
    End Class

End Namespace

Namespace Teigha.Runtime

    Public Enum LispDataType As Short
        Nil
        T_atom
        Void
        Text
        Int32
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class LispFunctionAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits Global.System.Exception
    End Class

End Namespace
