''' <summary>
''' Example host program: hands every byte of a capture file or serial device to clsConsole and
''' prints what it raises.
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this instance, so each event it raises
    ''' while Main feeds bytes is printed from inside the PassByte call.
    ''' </summary>
    Private WithEvents myConsole As New clsConsole

    ''' <summary>
    ''' Returns the process exit code: 1 for a wrong argument count or a path that cannot be opened,
    ''' and 0 once the whole stream has been fed.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: ScoreboardConsole.Example <capture file or serial device>")
            Return 1
        End If
        Console.WriteLine(myConsole.ConsoleDescription)
        Dim input As IO.Stream
        Try
            input = IO.File.OpenRead(args(0))
        Catch ex As Exception
            Console.Error.WriteLine("cannot open " & args(0) & ": " & ex.Message)
            Return 1
        End Try
        Using input
            ' ReadByte gives 0 to 255, or -1 at end of stream, so the loop stops only at the end
            ' and CByte never overflows.
            Dim b As Integer = input.ReadByte()
            Do While b <> -1
                myConsole.PassByte(CByte(b))
                b = input.ReadByte()
            Loop
        End Using
        Return 0
    End Function

    Private Sub myConsole_DataReady(ByVal Data_Fields() As String) Handles myConsole.DataReady
        Console.WriteLine("DataReady")
        For i As Integer = 0 To Data_Fields.Length - 1
            ' Pairs value i with name i, which needs AvailableDataFields to hold at least as many
            ' entries as the raised array.
            Console.WriteLine("  " & myConsole.AvailableDataFields(i) & "=" & Data_Fields(i))
        Next
    End Sub

    Private Sub myConsole_DataEvent(ByVal EventDescription As String) Handles myConsole.DataEvent
        Console.WriteLine("DataEvent " & EventDescription)
    End Sub

    Private Sub myConsole_ChangeDrawSpeed(ByVal HighSpeed As Boolean) Handles myConsole.ChangeDrawSpeed
        Console.WriteLine("ChangeDrawSpeed " & HighSpeed)
    End Sub
End Module
