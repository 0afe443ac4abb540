''' <summary>
''' Small conversions for Sales Server parameters.
''' </summary>
Public Module Utilities

    Public Function YOrN(ByVal value As Boolean) As String
        Return If(value, "Y", "N")
    End Function

End Module
