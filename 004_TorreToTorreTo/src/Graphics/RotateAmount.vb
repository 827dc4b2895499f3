Namespace Graphics
    ''' <summary>
    ''' An enumeration for different rotating directions.
    ''' </summary>
    Public Enum RotateAmount
        ''' <summary>
        ''' Only quarter-turn steps exist; there is no member for zero rotation.
        ''' </summary>
        Rotate_90
        Rotate_180
        Rotate_270
    End Enum
End Namespace
