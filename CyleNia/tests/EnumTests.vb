''' <summary>
''' Checks that each listed name parses to its position in the list, so "Audio" must equal 2, and
''' that the enum's member count matches the list length.
''' </summary>
Public Class EnumTests
    <Theory>
    <InlineData(GetType(StreamKind), New String() {"General", "Visual", "Audio", "Text", "Chapters", "Image", "Menu", "Max"})>
    <InlineData(GetType(InfoOptions), New String() {"ShowInInform", "Reserved", "ShowInSupported", "TypeOfValue", "Max"})>
    Public Sub NumbersFollowDeclarationOrder(kind As Type, names As String())
        For i = 0 To names.Length - 1
            Assert.Equal(CULng(i), Convert.ToUInt64([Enum].Parse(kind, names(i))))
        Next
        Assert.Equal(names.Length, [Enum].GetValues(kind).Length)
    End Sub
End Class
