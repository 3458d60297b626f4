''' <summary>
''' Windows virtual-key codes for Shift, Ctrl and the left Windows key, stored as bytes.
''' </summary>
Public Enum VirtualKeyCode As Byte
    CONTROL = &H11
    LWIN = &H5B
    SHIFT = &H10
End Enum
