''' <summary>
''' The host's part: reads one command a line, a public method of TORLAFENClientProxy and its
''' arguments ("" is an empty string; ByRef arguments may be left out), calls it, and prints the
''' result and every ByRef argument. Events print through NTOECEventClass as they arrive.
''' </summary>
Module Host

    Sub Main()
        Dim proxy As New TORLAFENClientProxy()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Try
                Run(proxy, line)
            Catch ex As Exception
                Console.WriteLine("error: " & If(ex.InnerException, ex).Message)
            End Try
            line = Console.ReadLine()
        End While
    End Sub

    Private Sub Run(ByVal proxy As TORLAFENClientProxy, ByVal line As String)
        Dim words = Regex.Matches(line, """[^""]*""|\S+").Cast(Of Match)().Select(Function(m) m.Value.Trim(""""c)).ToList()
        If words.Count = 0 Then Return
        Dim method = GetType(TORLAFENClientProxy).GetMethods().FirstOrDefault(Function(m) String.Equals(m.Name, words(0), StringComparison.OrdinalIgnoreCase))
        If method Is Nothing Then
            Console.WriteLine("unknown command: " & words(0))
            Return
        End If
        Dim params = method.GetParameters()
        Dim args(params.Length - 1) As Object
        For i = 0 To params.Length - 1
            Dim type = If(params(i).ParameterType.IsByRef, params(i).ParameterType.GetElementType(), params(i).ParameterType)
            If i + 1 < words.Count Then
                Dim day As Date
                If type Is GetType(Double) AndAlso Not Double.TryParse(words(i + 1), NumberStyles.Float, CultureInfo.InvariantCulture, Nothing) AndAlso Date.TryParse(words(i + 1), CultureInfo.InvariantCulture, DateTimeStyles.None, day) Then
                    args(i) = day.ToOADate()
                Else
                    args(i) = Convert.ChangeType(words(i + 1), type, CultureInfo.InvariantCulture)
                End If
            ElseIf type.IsValueType Then
                args(i) = Activator.CreateInstance(type)
            End If
        Next
        Dim result = method.Invoke(proxy, args)
        If method.ReturnType IsNot GetType(Void) Then Console.WriteLine("-> " & NTOECEventClass.Format(result))
        For i = 0 To params.Length - 1
            If params(i).ParameterType.IsByRef Then Console.WriteLine(params(i).Name & " = " & NTOECEventClass.Format(args(i)))
        Next
    End Sub

End Module
