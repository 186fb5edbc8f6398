' Holds a window's placement, with fields in the same order as the Win32 WINDOWPLACEMENT
' structure, and can be serialized.
Namespace WindowPlacement
    <Serializable>
    Public Structure WINDOWPLACEMENT1
        Public length As Integer
        Public flags As Integer
        Public showCmd As Integer
        Public minPosition As POINT
        Public maxPosition As POINT
        Public normalPosition As RECT
    End Structure
End Namespace
