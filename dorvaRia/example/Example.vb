'Example: Example ACCOUNT PASSWORD INSTALLFOLDER MACHINENAME
'logs in, lists the subscriptions and names this machine
Module Example
    Sub Main(ByVal args As String())
        Dim app As New dllFTComm With {.rootlocation = args(2)}
        Console.WriteLine("token " & app.Login(args(0), args(1)))
        For Each db As dorvaRia.DataBase In app.GetSubscriptions(app.token, app.muid).lstSubscriptions
            Console.WriteLine(db.intDB & " " & db.strFileName & If(db.isActive, " active", " inactive"))
        Next
        Console.WriteLine("machine " & app.UPDATEMachineName(args(3)))
    End Sub
End Module
