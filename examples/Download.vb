Module Download
    Sub Run(args As String())
    End Sub
End Module
