Module Charts
    Sub Run()
    End Sub
End Module
