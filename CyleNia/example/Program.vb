''' <summary>
''' Prints every member of the StreamKind and InfoOptions enums as "Type.Member = number",
''' converting each value to UInt32 so the underlying numbers are shown.
''' </summary>
Module Program
    Sub Main()
        For Each kind As Type In {GetType(StreamKind), GetType(InfoOptions)}
            For Each value In [Enum].GetValues(kind)
                Console.WriteLine("{0}.{1} = {2}", kind.Name, value, Convert.ToUInt32(value))
            Next
        Next
    End Sub
End Module
