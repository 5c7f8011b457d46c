Public Module StringEx
    ''' <summary>True for a Boolean True, a non-zero number, or "true", "yes", "1" or "-1" in any case.</summary>
    Public Function ToBool(ByVal value As Object) As Boolean
        If TypeOf value Is Boolean Then Return CBool(value)
        If TypeOf value Is String OrElse Not IsNumeric(value) Then
            Return {"true", "yes", "1", "-1"}.Contains(Convert.ToString(value).Trim().ToLowerInvariant())
        End If
        Return CDbl(value) <> 0
    End Function
End Module
