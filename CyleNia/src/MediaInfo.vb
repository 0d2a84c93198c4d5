''' <summary>
''' Define the kind of stream (needed for some functions
''' </summary>
Public Enum StreamKind As UInteger
    ''' <summary>
    ''' Numbers follow declaration order; reordering members shifts them.
    ''' </summary>
    General  ' 0
    Visual  ' 1
    Audio  ' 2
    Text  ' 3
    Chapters ' 4
    Image  ' 5
    Menu  ' 6
    ''' <summary>
    ''' Max counts the kinds above; it is no stream kind.
    ''' </summary>
    Max  ' 7
End Enum

''' <summary>
''' Define the level of information wanted
''' </summary>
Public Enum InfoOptions As UInteger
    ShowInInform ' 0
    Reserved ' 1
    ShowInSupported ' 2
    TypeOfValue ' 3
    Max ' 4
End Enum
