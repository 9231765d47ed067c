Module Register
    Sub Run()
    End Sub
End Module
