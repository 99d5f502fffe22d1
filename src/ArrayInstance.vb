''' <summary>
''' Builds Object arrays whose indices start at caller-given lower bounds instead of zero, like
''' classic VB arrays such as (1 To 5). The one- and two-dimension overloads pack their bounds into
''' per-dimension arrays and pass them to the private overload, which turns each bound pair into a
''' length.
''' </summary>
Public Class ArrayInstance
    Friend Shared Function CreateWithBounds(ByVal lb1 As Integer, ByVal ub1 As Integer) As Array
        Dim aryLowerBound As Integer()
        Dim aryUpperBound As Integer()

        ReDim aryLowerBound(0)
        aryLowerBound(0) = lb1
        ReDim aryUpperBound(0)
        aryUpperBound(0) = ub1

        Return CreateWithBounds(aryLowerBound, aryUpperBound)
    End Function

    Friend Shared Function CreateWithBounds(ByVal lb1 As Integer, ByVal ub1 As Integer, ByVal lb2 As Integer, ByVal ub2 As Integer) As Array
        Dim aryLowerBound As Integer()
        Dim aryUpperBound As Integer()

        ReDim aryLowerBound(1)
        aryLowerBound(0) = lb1
        aryLowerBound(1) = lb2
        ReDim aryUpperBound(1)
        aryUpperBound(0) = ub1
        aryUpperBound(1) = ub2

        Return CreateWithBounds(aryLowerBound, aryUpperBound)

    End Function

    Private Shared Function CreateWithBounds(ByVal aryLowerBounds As Array, ByVal aryUpperBounds As Array) As Array
        Dim aryLower As Integer() = CType(aryLowerBounds, Integer())
        Dim aryUpper As Integer() = CType(aryUpperBounds, Integer())
        Dim aryLengths(aryUpper.Length - 1) As Integer
        For i As Integer = 0 To aryUpper.Length - 1
            ' Both ends count: lb 1 and ub 5 give 5 elements indexed 1 to 5. If ub is below lb
            ' minus one, the length is negative and Array.CreateInstance rejects it.
            aryLengths(i) = aryUpper(i) - aryLower(i) + 1
        Next
        Return Array.CreateInstance(GetType(System.Object), aryLengths, aryLower)
    End Function
End Class
