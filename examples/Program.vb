''' <summary>
''' One short example a library: Examples.exe buttons|download|settings|cdat|register [arguments].
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' Dropping the command word lets each Run read its own arguments from position 0.
        Dim rest = args.Skip(1).ToArray()
        ' No arguments selects the empty string, which falls to the usage text and exit code 2.
        Select Case If(args.Length > 0, args(0), "")
            Case "buttons" : Buttons.Run(rest)
            Case "download" : Download.Run(rest)
            Case "settings" : Settings.Run(rest)
            Case "cdat" : Charts.Run()
            Case "register" : Register.Run()
            Case Else
                Console.WriteLine("usage: Examples.exe buttons [out.png] | download <folder> <url>... | settings [file] | cdat | register")
                Return 2
        End Select
        Return 0
    End Function
End Module
