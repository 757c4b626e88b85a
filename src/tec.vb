Module tec
End Module
