Namespace XMod.Common
Public Module Globals
    ''' <summary>
    ''' Backed by Short; Unknown is -1, and the encodings count from zero.
    ''' </summary>
    Public Enum TextEncoding As Short
        Unknown = -1
        Utf7 = 0
        Utf8 = 1
        Utf16LittleEndian = 2
        Utf16BigEndian = 3
    End Enum
End Module
End Namespace
