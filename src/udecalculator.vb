Module udecalculator
End Module
