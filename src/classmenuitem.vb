Public Structure structuremenuitem
    Dim name As String
End Structure
