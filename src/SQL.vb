Module SQL
End Module
