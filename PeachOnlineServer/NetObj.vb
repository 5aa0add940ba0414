Public Module NetObj
End Module
