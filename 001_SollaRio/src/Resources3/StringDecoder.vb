Namespace Resources3

    ''' <summary>
    ''' The product hides its own strings behind an index. Those strings are not part of these
    ''' sources, so nothing here decodes them: every call says so.
    ''' </summary>
    Public Module StringDecoder

        Public Function GetDecodedString(ByVal index As Integer, ByVal culture As Globalization.CultureInfo) As String
            Throw New NotSupportedException("The product's hidden string " & index & " is not part of these sources.")
        End Function

    End Module

End Namespace
