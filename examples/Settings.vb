Module Settings
    Sub Run(args As String())
    End Sub
End Module
