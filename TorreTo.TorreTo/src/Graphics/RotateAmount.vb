Namespace Graphics
    ''' <summary>
    ''' An enumeration for different rotating directions.
    ''' </summary>
    Public Enum RotateAmount
        ''' <summary>
        ''' Only quarter-turn steps exist; there is no member for zero rotation.
        ''' </summary>
        Rotate90Flip
        Rotate180Flip
        Rotate270Flip
    End Enum
End Namespace
