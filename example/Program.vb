Module Program

    ''' <summary>
    ''' dotnet run --project example -- PORT COMMAND [INTEGER...]: calls the public command of
    ''' Sony777ES with the port and the integers, and prints what it returns.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim objPlayer As New Sony777ESControl.Sony777ES()
        Dim objArgs() As Object = args.Skip(2).Prepend(args(0)).Select(Function(str) CObj(CInt(str))).ToArray()

        Console.WriteLine(CallByName(objPlayer, args(1), CallType.Method, objArgs))
    End Sub

End Module
