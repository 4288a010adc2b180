''' -----------------------------------------------------------------------------
''' <summary>
''' Statistical functions
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CStats
    Private Const MACHEP As Double = 0.00000000000000011102230246251565
    Private Const MAXLOG As Double = 709.782712893384
    Private Const MINLOG As Double = -745.1332191019412
    Private Const MAXGAM As Double = 171.6243769563027

    ''' <summary>
    ''' Inverse of the standard normal CDF by rational approximation, split into a lower tail, a
    ''' centre and an upper tail at 0.02425 and 0.97575. Expects 0 &lt; p &lt; 1; p = 0.5 gives q =
    ''' 0 and so returns 0.
    ''' </summary>
    Public Shared Function InvNorm(ByVal p As Double) As Double
        Dim dblRetVal As Double = 0

        Dim a() As Double = {-39.69683028665376, 220.9460984245205, _
                             -275.9285104469687, 138.357751867269, _
                             -30.66479806614716, 2.506628277459239}
        Dim B() As Double = {-54.47609879822406, 161.5858368580409, _
                             -155.6989798598866, 66.80131188771972, _
                             -13.28068155288572}
        Dim c() As Double = {-0.007784894002430293, -0.3223964580411365, _
                             -2.400758277161838, -2.549732539343734, _
                             4.374664141464968, 2.938163982698783}
        Dim D() As Double = {0.007784695709041462, 0.3224671290700398, _
                             2.445134137142996, 3.754408661907416}

        ' Define break-points.
        Dim p_low As Double = 0.02425
        Dim p_high As Double = 1 - p_low
        Dim q As Double
        Dim r As Double

        ' Rational approximation for lower region.
        If p < p_low Then
            q = Math.Sqrt(-2 * Math.Log(p))
            dblRetVal = (((((c(0) * q + c(1)) * q + c(2)) * q + c(3)) * q + c(4)) * q + c(5)) / _
                       (((((D(0) * q + D(1)) * q + D(2)) * q + D(3)) * q + 1))
            ' Rational approximation for upper region.
        ElseIf p > p_high Then
            ' Mirrors the lower tail using 1 - p and negates the result, relying on the symmetry
            ' of the normal distribution.
            q = Math.Sqrt(-2 * Math.Log(1 - p))
            dblRetVal = -(((((c(0) * q + c(1)) * q + c(2)) * q + c(3)) * q + c(4)) * q + c(5)) / _
                        (((((D(0) * q + D(1)) * q + D(2)) * q + D(3)) * q + 1))
            ' Rational approximation for central region.
        Else
            q = p - 0.5
            r = q * q
            dblRetVal = (((((a(0) * r + a(1)) * r + a(2)) * r + a(3)) * r + a(4)) * r + a(5)) * q / _
                       (((((B(0) * r + B(1)) * r + B(2)) * r + B(3)) * r + B(4)) * r + 1)
        End If

        Return dblRetVal
    End Function

    ''' <summary>
    ''' Shifts and scales the standard value; p = 0.5 with mean 10 and stdev 2 gives 0 * 2 + 10 =
    ''' 10.
    ''' </summary>
    Public Shared Function InvNorm(ByVal p As Double, ByVal mean As Double, ByVal stdev As Double) As Double
        Return (InvNorm(p) * stdev) + mean
    End Function

    ''' <summary>
    ''' mean and stdev belong to the underlying normal, the logarithm of the result; p = 0.5 gives
    ''' Exp(mean).
    ''' </summary>
    Public Shared Function InvLogNorm(ByVal p As Double, ByVal mean As Double, ByVal stdev As Double) As Double
        Return Math.Exp(mean + stdev * InvNorm(p))
    End Function

    ''' <summary>
    ''' With A = 0 and B = 1 the rescale is an identity, so the bisection result in [0,1] is
    ''' returned.
    ''' </summary>
    Public Overloads Shared Function InvBeta(ByVal p As Double, ByVal alpha As Double, ByVal beta As Double) As Double
        Return InvBeta(p, alpha, beta, 0, 1)
    End Function

    ''' <summary>
    ''' Bisection on [0,1] until the bracket is 1e-6 wide, about 20 halvings, capped at 1000. The
    ''' result is rescaled to [A, B] when B &gt; A. For example, 0.5 with A = 2 and B = 6 gives 4.
    ''' </summary>
    Public Overloads Shared Function InvBeta(ByVal p As Double, ByVal alpha As Double, ByVal beta As Double, ByVal A As Double, ByVal B As Double) As Double
        Dim dblRetVal As Double = 0
        Dim dblLoVal As Double = 0
        Dim dblHiVal As Double = 1
        Dim dblPrecision As Double = 0.000001
        Dim intMaxIter As Integer = 1000
        Dim intIterCount As Integer = 0
        While (dblHiVal - dblLoVal) > dblPrecision
            dblRetVal = (dblHiVal + dblLoVal) / 2
            ' The regularised function rises with x, so a value above p means the quantile lies
            ' below the midpoint and the upper bound moves down. Each test runs two Simpson
            ' integrations of 1000 intervals.
            If RegIncompleteBeta(alpha, beta, dblRetVal) > p Then
                dblHiVal = dblRetVal
            Else
                dblLoVal = dblRetVal
            End If
            If intIterCount > intMaxIter Then Exit While
            intIterCount += 1
        End While
        ' When B is not above A, the [0,1] value is returned unscaled.
        If B > A Then dblRetVal = dblRetVal * (B - A) + A
        Return dblRetVal
    End Function

    ''' <summary>
    ''' Integral of t^(alpha-1)(1-t)^(beta-1) from 0 to x, not divided by Beta(alpha, beta).
    ''' </summary>
    Public Shared Function IrregIncompleteBeta(ByVal alpha As Double, ByVal beta As Double, _
                                                ByVal x As Double) As Double
        Dim objParams As New List(Of Double)
        objParams.Add(alpha)
        objParams.Add(beta)
        Return SimpsonsRule(0, x, 1000, AddressOf IncompleteBetaEquation, objParams)
    End Function

    Public Shared Function RegIncompleteBeta(ByVal alpha As Double, ByVal beta As Double, _
                                                ByVal x As Double) As Double
        Dim objParams As New List(Of Double)
        objParams.Add(alpha)
        objParams.Add(beta)
        ' Dividing by the same integral over [0,1], which Beta also computes, makes the result 1
        ' at x = 1 and 0 at x = 0, where h is zero.
        Return SimpsonsRule(0, x, 1000, AddressOf IncompleteBetaEquation, objParams) / SimpsonsRule(0, 1, 1000, AddressOf IncompleteBetaEquation, objParams)
    End Function

    Public Shared Function Beta(ByVal a As Double, ByVal b As Double) As Double
        Dim objParams As New List(Of Double)
        objParams.Add(a)
        objParams.Add(b)
        Return SimpsonsRule(0, 1, 1000, AddressOf IncompleteBetaEquation, objParams)
    End Function

    ''' <summary>
    ''' Composite Simpson's rule with weights 1, 4, 2, ..., 4, 1 times h/3; the alternation ends on
    ''' 4 only when n is even, as with the 1000 used here. For TestF on [0,1] with n = 2: h = 0.5,
    ''' total = 0.5/3 * (0 + 1) + 0.5/3 * 4 * 0.125 = 0.25, the exact value.
    ''' </summary>
    Public Shared Function SimpsonsRule(ByVal a As Double, ByVal b As Double, ByVal n As Integer, _
                                        ByVal equation As EquationHnd, _
                                        ByVal otherParam As List(Of Double)) As Double
        Dim dblIntrim As Double = a
        Dim h As Double = (b - a) / n
        Dim dblTmpA1 As Double
        Dim dblTmpA2 As Double
        Dim lstTmp As List(Of Double)
        Dim dblTotal As Double

        ' GetRange copies the fixed parameters, so appending the point leaves otherParam
        ' unchanged; the point is always the last element.
        lstTmp = otherParam.GetRange(0, otherParam.Count)
        lstTmp.Add(a)
        dblTmpA1 = equation(lstTmp)
        lstTmp = otherParam.GetRange(0, otherParam.Count)
        lstTmp.Add(b)
        dblTmpA2 = equation(lstTmp)
        dblTotal = h / 3 * (dblTmpA1 + dblTmpA2)

        For I As Integer = 1 To n - 1
            dblIntrim = a + h * I
            lstTmp = otherParam.GetRange(0, otherParam.Count)
            lstTmp.Add(dblIntrim)
            dblTmpA1 = equation(lstTmp)
            If I Mod 2 = 1 Then
                dblTotal += h / 3 * 4 * dblTmpA1
            Else
                dblTotal += h / 3 * 2 * dblTmpA1
            End If
        Next

        Return dblTotal
    End Function

    Public Shared Function IncompleteBetaEquation(ByVal params As List(Of Double)) As Double
        Dim dblRetVal As Double
        ' Params are (alpha, beta, x). The endpoints return 0 instead of evaluating the powers,
        ' where 0 raised to a negative exponent would be infinite for alpha or beta below 1.
        If params(2) = 0 Or params(2) = 1 Then
            dblRetVal = 0
        Else
            dblRetVal = params(2) ^ (params(0) - 1) * (1 - params(2)) ^ (params(1) - 1)
        End If
        Return dblRetVal
    End Function

    ''' <summary>
    ''' Returns the cube of the first value; when passed to SimpsonsRule with no fixed parameters,
    ''' that first value is the evaluation point.
    ''' </summary>
    Public Shared Function TestF(ByVal params As List(Of Double)) As Double
        Return params(0) ^ 3
    End Function

    ''' <summary>
    ''' Receives the caller's fixed parameters followed by the evaluation point.
    ''' </summary>
    Delegate Function EquationHnd(ByVal Arguments As List(Of Double)) As Double

End Class
