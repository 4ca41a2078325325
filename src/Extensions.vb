''' <summary>
''' Inclusive range checks where both bounds count. The Integer overload compares against Double
''' bounds, so IsBetween(5, 4.5, 5.5) is True.
''' </summary>
Public Module Extensions
    Function IsBetween(ByVal doubleVal As Double, ByVal min As Double, ByVal max As Double) As Boolean
        Return (doubleVal >= min) AndAlso (doubleVal <= max)
    End Function

    Function IsBetween(ByVal int As Integer, ByVal min As Double, ByVal max As Double) As Boolean
        Return (int >= min) AndAlso (int <= max)
    End Function
End Module
