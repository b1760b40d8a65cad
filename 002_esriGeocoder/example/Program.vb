' Prints the fields of each comma-separated address line on the command line, one a line, with the
' quotes taken off a quoted field that holds a comma.
Module Program
    Sub Main(args As String())
        For Each sArg As String In args
            Dim sLine As String = sArg
            Do While sLine.Length > 0
                Console.WriteLine(RemoveQuotes(RemoveFirstString(sLine, ",", """"), """"))
            Loop
        Next
    End Sub
End Module
