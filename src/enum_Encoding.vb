''' <summary>
''' Datei-Kodierungstypen
''' </summary>
Public Enum enum_Encoding
    ''' <summary>
    ''' UTF7
    ''' </summary>
    UTF7
    ''' <summary>
    ''' utf8
    ''' </summary>
    UTF8
    ''' <summary>
    ''' UTF32
    ''' </summary>
    UTF32
    ''' <summary>
    ''' ascii
    ''' </summary>
    ASCII
    ''' <summary>
    ''' unicode
    ''' </summary>
    UNICODE
    ''' <summary>
    ''' Big Endian UNICODE
    ''' </summary>
    BIGENDIANUNICODE
End Enum
