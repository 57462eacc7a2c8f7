''' <summary>
''' Adds a String extension that treats Nothing, empty or whitespace-only text (after Trim) as
''' blank.
''' </summary>
Module StringClassExtension

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsNullOrWhiteSpace(aString As String) As Boolean
        Return aString Is Nothing OrElse String.IsNullOrEmpty(aString.ToString().Trim())
    End Function

End Module
