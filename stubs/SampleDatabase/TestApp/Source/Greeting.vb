''' <summary>
''' Prints one fixed greeting line to the console when run.
''' </summary>
Module Greeting
    Sub Main()
        Console.WriteLine("Hello from TestApp.")
    End Sub
End Module
