Public Class UtilitiesVB1
    Public Shared Function MakeFraction(ByVal DecimalNumber As Object, _
Optional LargestDenominator As Long = 64, _
Optional bShowDash As Boolean = False) As String
        'Makes the fractional representation of a decimal number
        '
        'DecimalNumber        Any decimal number, such as the
        '                     decimal representation of a fraction

        'LargestDenominator   Largest denominator
        '
        'bShowDash            Use a dash between the integer and
        '                     the numerator

        'Returns a string with the fractional representation

        Dim N1 As Long
        Dim D1 As Long
        Dim LargestCommonDivisor As Long
        Dim GCDResults As Long
        Dim Remainder As Long
        Dim WholeNumber As Long

        ' Non-numeric input never assigns the result, so Nothing is returned.
        If IsNumeric(DecimalNumber) Then
            'Handle negative and integer numbers
            DecimalNumber = CDbl(DecimalNumber)
            WholeNumber = Fix(DecimalNumber)

            D1 = LargestDenominator
            'This expression extracts the decimal portion
            'of the number
            N1 = Format$(D1 * Math.Abs(DecimalNumber - WholeNumber), "0")
            'A fraction that rounds up to the whole denominator
            'carries into the whole number
            If (N1 = D1) Then
                WholeNumber = WholeNumber + Math.Sign(CDbl(DecimalNumber))
                N1 = 0
            End If

            If (N1 <> 0) Then
                '  Find the largest number that will divide evenly into
                '  both numbers.  This will be the "greatest common divisor."
                '
                LargestCommonDivisor = LargestDenominator
                GCDResults = N1
                ' Euclid's algorithm. When it ends, LargestCommonDivisor holds the GCD; for
                ' example, 64 and 16 give 16, so 16/64 becomes 1/4.
                Do
                    Remainder = (LargestCommonDivisor Mod GCDResults)
                    LargestCommonDivisor = GCDResults
                    GCDResults = Remainder
                Loop Until (Remainder = 0)
                '  Reduce the fraction by dividing both numbers by
                '  the greatest common divisor.
                '
                N1 = N1 \ LargestCommonDivisor
                D1 = D1 \ LargestCommonDivisor

                MakeFraction = IIf(WholeNumber = 0 And CDbl(DecimalNumber) < 0, "-", "") _
                    & CStr(WholeNumber) _
                    & IIf(bShowDash, "-", "  ") _
                    & CStr(N1) & _
                    "/" & CStr(D1)

            Else
                ' A fraction that rounds to 0 leaves only the whole number.
                MakeFraction = CStr(WholeNumber)
            End If
        End If
    End Function
End Class
