Public Class WorksheetFunctions

    ''' <summary>
    ''' Indexes each dimension from 0 to its upper bound. A 2-D input is flattened row by row, so in
    ''' a 2x3 array element (1,2) lands at 1*3+2 = 5. Any rank above 2 throws.
    ''' </summary>
    Private Shared Function ToDoubleArray1D(ByVal arrayIn As Array) As Double()
        Dim out() As Double
        If arrayIn.Rank = 1 Then
            ReDim out(UBound(arrayIn))

            For i = 0 To UBound(arrayIn)
                If Not IsNumeric(arrayIn(i)) Then Throw New ArgumentException("Found non-numeric value: " & arrayIn(i).ToString)
                out(i) = arrayIn(i)
            Next

            Return out
        ElseIf arrayIn.Rank = 2 Then
            Dim numColumns As Integer = UBound(arrayIn, 2) + 1
            ReDim out(((UBound(arrayIn, 1) + 1) * (numColumns)) - 1)

            For i = 0 To UBound(arrayIn, 1)
                For j = 0 To numColumns - 1
                    If Not IsNumeric(arrayIn(i, j)) Then Throw New ArgumentException("Found non-numeric value: " & arrayIn(i, j).ToString)
                    out((i * numColumns) + j) = arrayIn(i, j)
                Next
            Next

            Return out
        Else
            Throw New ArgumentException("Too many dimensions")
        End If
    End Function

    Public Shared Function NormSInv(ByVal p As Double) As Double
        ' The input must lie strictly between 0 and 1; both 0 and 1 are rejected.
        If p <= 0 Or p >= 1 Then Throw New ArgumentOutOfRangeException()

        Dim q, r As Double
        ' The breakpoints 0.02425 and 0.97575 sum to 1, splitting the range into a lower tail, a
        ' centre and a mirrored upper tail.
        If p < 0.02425 Then
            'Rational approximation for lower region
            q = Math.Sqrt(-2 * Math.Log(p))
            Return (((((-0.007784894002430293 * q - 0.3223964580411365) * q - 2.400758277161838) * q - 2.549732539343734) * q + 4.374664141464968) * q + 2.938163982698783) / ((((0.007784695709041462 * q + 0.3224671290700398) * q + 2.445134137142996) * q + 3.754408661907416) * q + 1)
        ElseIf p <= 0.97575 Then
            'Rational Approximation for Central Region
            q = p - 0.5
            r = q * q
            ' The centre formula is odd in q, so p = 0.5 gives q = 0 and returns exactly 0.
            Return (((((-39.69683028665376 * r + 220.9460984245205) * r - 275.9285104469687) * r + 138.357751867269) * r - 30.66479806614716) * r + 2.506628277459239) * q / (((((-54.47609879822406 * r + 161.5858368580409) * r - 155.6989798598866) * r + 66.80131188771972) * r - 13.28068155288572) * r + 1)
        Else
            'Rational approximation for upper region
            q = Math.Sqrt(-2 * Math.Log(1 - p))
            ' Uses the lower-tail coefficients on 1 - p and negates the result, so NormSInv(1 - p)
            ' = -NormSInv(p).
            Return -(((((-0.007784894002430293 * q - 0.3223964580411365) * q - 2.400758277161838) * q - 2.549732539343734) * q + 4.374664141464968) * q + 2.938163982698783) / ((((0.007784695709041462 * q + 0.3224671290700398) * q + 2.445134137142996) * q + 3.754408661907416) * q + 1)
        End If

    End Function


    Public Shared Function Sum(ByVal ParamArray values() As Object) As Double
        Dim _Sum As Double = 0

        For Each Value In ToDoubleArray1D(values)
            _Sum += Value
        Next

        Return _Sum
    End Function

    Public Shared Function Sum(ByVal values As Array) As Double
        Return ToDoubleArray1D(values).Sum()
    End Function

    Public Shared Function Min(ByVal ParamArray values() As Object) As Double
        ' With no arguments the loop never runs and Double.MaxValue is returned; the Array
        ' overload uses LINQ Min, which throws on an empty array.
        Dim _Min As Double = Double.MaxValue

        Dim vals() = ToDoubleArray1D(values)
        For i = 0 To UBound(vals)
            If vals(i) < _Min Then _Min = vals(i)
        Next

        Return _Min
    End Function

    Public Shared Function Min(ByVal values As Array) As Double
        Return ToDoubleArray1D(values).Min
    End Function

    Public Shared Function Max(ByVal ParamArray values() As Object) As Double
        ' With no arguments the result is Double.MinValue.
        Dim _Max As Double = Double.MinValue
        For Each Value In ToDoubleArray1D(values)
            If Value > _Max Then _Max = Value
        Next

        Return _Max
    End Function

    Public Shared Function Max(ByVal values As Array) As Double
        Return ToDoubleArray1D(values).Max()
    End Function

    Public Shared Function Average(ByVal ParamArray values() As Object) As Double
        Dim Avg As Double = 0
        Dim vals = ToDoubleArray1D(values)
        ' Keeps a running mean instead of a sum. For {2, 4}: i=1 gives 0 + 2/1 = 2; i=2 gives
        ' 0.5*2 + 4/2 = 3. With no values the result is 0.
        For i = 1 To vals.Count
            Avg = (1 - (1 / i)) * Avg + (vals.GetValue(i - 1) / i)
        Next

        vals = Nothing
        Return Avg
    End Function

    Public Shared Function Average(ByVal values As Array) As Double
        Return ToDoubleArray1D(values).Average()
    End Function

    Public Shared Function Product(ByVal ParamArray values() As Object) As Double
        Dim Prod As Double = 1

        For i = 0 To UBound(values)
            If Not IsNumeric(values(i)) Then Throw New ArgumentException("Found non-numeric value: " & values(i).ToString)

            Prod *= CDbl(values(i))
        Next

        Return Prod
    End Function

    Public Shared Function Product(ByVal values As Array) As Double
        Dim Prod As Double = 1
        For Each Value In ToDoubleArray1D(values)
            Prod *= Value
        Next
        Return Prod
    End Function


    Public Shared Function SumProduct(ByVal values1() As Object, ByVal values2() As Object) As Double
        If UBound(values1) <> UBound(values2) Then Throw New ArgumentException("Array sizes do not match")

        Dim sumprod As Double = 0
        For i = 0 To UBound(values1)
            ' Relies on late-bound multiplication of the Object elements, with no numeric check
            ' before it.
            sumprod += values1(i) * values2(i)
        Next

        Return sumprod
    End Function

    Public Shared Function SumProduct(ByVal values1(,) As Object, ByVal values2(,) As Object) As Double
        Dim V1() As Double = ToDoubleArray1D(values1)
        Dim V2() As Double = ToDoubleArray1D(values2)
        ' Only the total element counts must match, so a 2x3 range pairs with a 3x2 range element
        ' by element in row-major order.
        If UBound(V1) <> UBound(V2) Then Throw New ArgumentException("Array sizes do not match")

        Dim sumprod As Double = 0
        For i = 0 To UBound(V1)
            sumprod += V1(i) * V2(i)
        Next

        Return sumprod
    End Function

    Public Shared Function Choose(ByVal index As Object, ByVal ParamArray values() As Object)
        ' The index is zero-based and is not range-checked, so a value outside the arguments
        ' throws.
        Return values(index)
    End Function

    Public Shared Function Choose(ByVal index As Object, ByVal values As Array)
        Return ToDoubleArray1D(values)(index)
    End Function


    Public Shared Function _And(ByVal ParamArray values() As Object) As Boolean
        Dim AllTrue = True
        For i = 0 To UBound(values)
            ' CBool maps nonzero numbers to True; with no arguments the result is True.
            AllTrue = AllTrue And CBool(values(i))
        Next

        Return AllTrue
    End Function
    Public Shared Function _And(ByVal values As Array) As Boolean
        Dim Prod As Double = 1
        For Each Value In ToDoubleArray1D(values)
            Prod *= Value
        Next
        ' True only when no element is zero, since any zero makes the product 0. For example {1,
        ' 2, 0} gives False, and an empty array gives True.
        Return Not (Prod = 0)
    End Function

    Public Shared Function _Or(ByVal ParamArray values() As Object) As Boolean
        Dim AnyTrue = False
        For i = 0 To UBound(values)
            AnyTrue = AnyTrue Or CBool(values(i))
        Next

        Return AnyTrue
    End Function
    Public Shared Function _Or(ByVal values As Array) As Boolean
        For Each Value In ToDoubleArray1D(values)
            ' Stops at the first nonzero element; an empty array returns False.
            If Value <> 0 Then Return True
        Next

        Return False
    End Function

End Class
