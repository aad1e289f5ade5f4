' Runs the protection check as a calling program does.
' Arguments: the INI file of the settings, then (optional) the folder of the protection file.
Module Program

    Function Main(args As String()) As Integer
        Dim protect As New NorsaVik_GI
        If args.Length > 0 Then protect.GetIniFileValue(args(0))
        If args.Length > 1 Then protect.Protection_FilePath = args(1)

        Dim message As String = ""
        Dim passed As Boolean = protect.InitaInitialize(message)
        Console.WriteLine("passed: " & passed)
        Console.WriteLine("message: " & message)
        If passed Then Console.WriteLine("user: " & protect.User_Code & " " & protect.User_Name)
        Return If(passed, 0, 1)
    End Function

End Module
