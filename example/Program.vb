' Prints a yes/no input request for terminal 7, then reads one DialogRs reply from standard input
' and prints the selection id and the entered text that ReadInput gives back.
Module Program

    Sub Main()
        Console.WriteLine(DialogMessage.DialogInput_YesNo("Enter PIN", 4, 7, 1, "OK", 2, "Cancel"))
        Dim sInput As String = ""
        Dim iId As Integer = DialogMessage.ReadInput(Encoding.UTF8.GetBytes(Console.In.ReadToEnd()), sInput)
        Console.WriteLine(iId)
        Console.WriteLine(sInput)
    End Sub

End Module
