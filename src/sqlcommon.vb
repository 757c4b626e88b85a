Module sqlcommon
End Module
