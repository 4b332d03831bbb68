' Stand-in for BricsCAD's LISP command line: loads the plug-in DLL named by the first argument,
' as NETLOAD would, then reads LISP calls from standard input, one a line, and prints each result.

Module CommandLine

    Private ReadOnly functions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        For Each type In Assembly.LoadFrom(IO.Path.GetFullPath(args(0))).GetTypes()
            For Each method In type.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                Dim lisp = method.GetCustomAttribute(Of LispFunctionAttribute)()
                If lisp IsNot Nothing Then functions(lisp.GlobalName) = method
            Next
        Next

        Dim line = Console.ReadLine()
        Do While line IsNot Nothing
            If line.Trim() <> "" Then
                Try
                    Console.WriteLine(Show(Evaluate(line)))
                Catch ex As System.Exception
                    Console.WriteLine("; error: " & ex.Message)
                End Try
            End If
            line = Console.ReadLine()
        Loop
    End Sub

    ' (name "text" 12 T nil): the call's words, strings kept whole with their escapes.
    Private Function Evaluate(line As String) As Object
        Dim words = Regex.Matches(line, """(?:[^""\\]|\\.)*""|[^\s()""]+").Select(Function(m) m.Value).ToList()
        Dim method As MethodInfo = Nothing
        If words.Count = 0 OrElse Not functions.TryGetValue(words(0), method) Then
            Throw New MissingMethodException("no function definition: " & words.FirstOrDefault())
        End If
        Dim values = words.Skip(1).Select(AddressOf Parse).ToArray()
        Dim args = If(values.Length = 0, Nothing, New ResultBuffer(values))
        Return method.Invoke(Nothing, BindingFlags.DoNotWrapExceptions, Nothing, {args}, Nothing)
    End Function

    ''' <summary>
    ''' Reals, quoted symbols and nested calls, which BricsCAD's LISP evaluates, end here in a
    ''' bad-argument error.
    ''' </summary>
    Private Function Parse(word As String) As TypedValue
        Dim number As Integer
        If word.StartsWith("""") Then Return New TypedValue(LispDataType.Text, Regex.Unescape(word.Substring(1, word.Length - 2)))
        If Integer.TryParse(word, number) Then Return New TypedValue(LispDataType.Int32, number)
        If word.Equals("T", StringComparison.OrdinalIgnoreCase) Then Return New TypedValue(LispDataType.T_atom, True)
        If word.Equals("nil", StringComparison.OrdinalIgnoreCase) Then Return New TypedValue(LispDataType.Nil)
        Throw New ArgumentException("bad argument: " & word)
    End Function

    ''' <summary>
    ''' Only a TypedValue result can be printed; a returned ResultBuffer, which BricsCAD shows as a
    ''' list, fails the conversion and is reported as an error.
    ''' </summary>
    Private Function Show(result As TypedValue) As String
        Select Case result.TypeCode
            Case LispDataType.T_atom : Return "T"
            Case LispDataType.Nil : Return "nil"
            Case LispDataType.Void : Return ""
            Case LispDataType.Text : Return """" & result.Value & """"
            Case Else : Return result.Value.ToString()
        End Select
    End Function

End Module
