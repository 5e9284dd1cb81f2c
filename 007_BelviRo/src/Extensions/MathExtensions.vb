Namespace Extensions

''' <summary>
'''  Provides methods related to math operations.
''' </summary>
Public Module MathExtensions
#Region "Exponential Moving Average (EMA)"
    ''' <summary>
    '''  Returns the alpha value for exponential moving average, adjusted by the number of (equivalent) samples.
    ''' </summary>
    ''' <param name="sampleCount">The number of (equivalent) samples.</param>
    ''' <returns>The alpha value.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function GetExponentialMovingAverageAlphaBySamples(sampleCount As Long) As Double
        ' Example: 9 samples give 2 / 10 = 0.2. One sample gives 1, so the newest value replaces
        ' the average outright. sampleCount must be at least 1 to keep alpha within (0, 1]; a
        ' count of 0 gives 2.
        Return 2 / (sampleCount + 1)
    End Function

    ''' <summary>
    '''  Returns the alpha value for exponential moving average, adjusted by the (maximum fractional) sample interval.
    ''' </summary>
    ''' <param name="currentSampleInterval">The current sample interval.</param>
    ''' <param name="maximumSampleInterval">The maximum sample interval.</param>
    ''' <returns>The alpha value.</returns>
    ''' <remarks>The EMA value retains the value obtained from samples at least as recent as the maximum sample interval.</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function GetExponentialMovingAverageAlphaByTimeInterval(currentSampleInterval As TimeSpan, maximumSampleInterval As TimeSpan) As Double
        ' Alpha grows linearly with the interval and is capped at 1. With a 10 s maximum, a 2 s
        ' gap gives 0.2, and any gap of 10 s or more gives 1, which discards the old average.
        ' maximumSampleInterval must be positive and the current interval not negative for alpha
        ' to stay within [0, 1].
        Return Math.Min(currentSampleInterval.TotalSeconds / maximumSampleInterval.TotalSeconds, CDbl(1))
    End Function

    ''' <summary>
    '''  Updates the EMA value by the specified alpha value.
    ''' </summary>
    ''' <param name="ema">The variable holding the original EMA value.</param>
    ''' <param name="value">The new value from measurement.</param>
    ''' <param name="alpha">The alpha factor.</param>
    ''' <remarks>
    '''  Alpha determines how much weight is assigned to the new sample. The larger the value is, the quicker the average catches up to the new value.
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentialMovingAverageUpdate(ByRef ema As Double, value As Integer, alpha As Double)
        ' Example: ema 10, value 20 and alpha 0.2 give 0.8 * 10 + 0.2 * 20 = 12. An alpha of 0
        ' leaves ema unchanged. The caller seeds ema, and a seed of 0 pulls early averages toward
        ' 0.
        ema = (1 - alpha) * ema + alpha * value
    End Sub

    ''' <inheritdoc cref="ExponentialMovingAverageUpdate(ByRef Double, Integer, Double)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentialMovingAverageUpdate(ByRef ema As Double, value As Long, alpha As Double)
        ' A Long beyond 2^53 loses precision when widened to Double.
        ema = (1 - alpha) * ema + alpha * value
    End Sub

    ''' <inheritdoc cref="ExponentialMovingAverageUpdate(ByRef Double, Integer, Double)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentialMovingAverageUpdate(ByRef ema As Double, value As Double, alpha As Double)
        ema = (1 - alpha) * ema + alpha * value
    End Sub

    ''' <summary>
    '''  Updates the EMA value with the interval of the sample.
    ''' </summary>
    ''' <param name="ema">The variable holding the original EMA value.</param>
    ''' <param name="value">The new value from measurement.</param>
    ''' <param name="currentSampleInterval">The current sample interval.</param>
    ''' <param name="maximumSampleInterval">The maximum sample interval.</param>
    ''' <remarks>
    '''  The EMA value retains the value obtained from samples at least as recent as the maximum sample interval.
    '''  The alpha is dynamically adjusted based on the interval between the last sample and this sample. Larger interval will result in larger alpha with a maximum of 1.
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentialMovingAverageTimeIntervalUpdate(ByRef ema As Double, value As Integer, currentSampleInterval As TimeSpan, maximumSampleInterval As TimeSpan)
        ' Because alpha is linear in the interval, splitting a gap changes the result. With a 10 s
        ' maximum, two 1 s updates keep 0.9 * 0.9 = 0.81 of the old average, while one 2 s update
        ' keeps 0.8.
        ExponentialMovingAverageUpdate(ema, value, GetExponentialMovingAverageAlphaByTimeInterval(currentSampleInterval, maximumSampleInterval))
    End Sub

    ''' <inheritdoc cref="ExponentialMovingAverageTimeIntervalUpdate(ByRef Double, Integer, TimeSpan, TimeSpan)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentialMovingAverageTimeIntervalUpdate(ByRef ema As Double, value As Long, currentSampleInterval As TimeSpan, maximumSampleInterval As TimeSpan)
        ExponentialMovingAverageUpdate(ema, value, GetExponentialMovingAverageAlphaByTimeInterval(currentSampleInterval, maximumSampleInterval))
    End Sub

    ''' <inheritdoc cref="ExponentialMovingAverageTimeIntervalUpdate(ByRef Double, Integer, TimeSpan, TimeSpan)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentialMovingAverageTimeIntervalUpdate(ByRef ema As Double, value As Double, currentSampleInterval As TimeSpan, maximumSampleInterval As TimeSpan)
        ExponentialMovingAverageUpdate(ema, value, GetExponentialMovingAverageAlphaByTimeInterval(currentSampleInterval, maximumSampleInterval))
    End Sub
#End Region

#Region "Exponential Weighted Moving Average (EWMA)"
    ''' <summary>
    '''  Returns the lambda value for exponential weighted moving average, adjusted by the (fractional) sample interval and half-life (half-life decay).
    ''' </summary>
    ''' <param name="currentSampleInterval">The current sample interval.</param>
    ''' <param name="halfLifeSampleInterval">The half-life sample interval.</param>
    ''' <returns>The lambda value.</returns>
    ''' <remarks>
    ''' <para>The half-life sample interval is used to determine the weight (of the last average value) after some specific <paramref name="halfLifeSampleInterval"/>;
    ''' e.g. when <paramref name="halfLifeSampleInterval"/> is set to 5 seconds, after five seconds, the weight of the last average value will be 1/2 of the original weight;
    ''' after ten seconds it becomes 1/4 of the original weight; after 25 seconds it becomes 1/32 of the original weight.</para>
    ''' <para>Generally, the value of <paramref name="halfLifeSampleInterval"/> should be one to three times of the mean value of the <see cref="ExponentiallyWeightedMovingAverageTimeIntervalUpdate"/>
    ''' method calls.</para>
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function GetExponentialMovingWeightedAverageLambdaByTimeInterval(currentSampleInterval As TimeSpan, halfLifeSampleInterval As TimeSpan) As Double
        ' This equals 2 ^ (-current / halfLife). A gap of one half-life gives 0.5, two half-lives
        ' give 0.25, and a zero gap gives 1, which ignores the new sample. For a non-negative gap
        ' and a positive half-life the result lies in (0, 1]. Unlike the linear EMA alpha,
        ' splitting a gap gives the same decay: with a 5 s half-life, two 1 s steps multiply to 2
        ' ^ (-0.4), the same as one 2 s step.
        Return Math.Exp(-Math.Log(2) * currentSampleInterval.TotalSeconds / halfLifeSampleInterval.TotalSeconds)
    End Function

    ''' <summary>
    '''  Updates the EWMA value by the specified lambda value.
    ''' </summary>
    ''' <param name="ewma">The variable holding the original EWMA value.</param>
    ''' <param name="value">The new value from measurement.</param>
    ''' <param name="lambda">The lambda factor.</param>
    ''' <remarks>
    '''  Lambda produces exponential decay on the last average value. The larger the value is, the smaller the decay will be, which the average will take longer to catch up to the new value.
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentiallyWeightedMovingAverageUpdate(ByRef ewma As Double, value As Integer, lambda As Double)
        ' Lambda weights the old average, the reverse of alpha in the EMA update, so lambda
        ' corresponds to 1 - alpha. Example: ewma 10, value 20 and lambda 0.5 give 15. The caller
        ' seeds ewma.
        ewma = lambda * ewma + (1 - lambda) * value
    End Sub

    ''' <inheritdoc cref="ExponentiallyWeightedMovingAverageUpdate(ByRef Double, Integer, Double)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentiallyWeightedMovingAverageUpdate(ByRef ewma As Double, value As Long, lambda As Double)
        ' A Long beyond 2^53 loses precision when widened to Double.
        ewma = lambda * ewma + (1 - lambda) * value
    End Sub

    ''' <inheritdoc cref="ExponentiallyWeightedMovingAverageUpdate(ByRef Double, Integer, Double)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentiallyWeightedMovingAverageUpdate(ByRef ewma As Double, value As Double, lambda As Double)
        ewma = lambda * ewma + (1 - lambda) * value
    End Sub

    ''' <summary>
    '''  Updates the EWMA value with the interval of the sample.
    ''' </summary>
    ''' <param name="ewma">The variable holding the original EWMA value.</param>
    ''' <param name="value">The new value from measurement.</param>
    ''' <param name="currentSampleInterval">The current sample interval.</param>
    ''' <param name="halfLifeSampleInterval">The half-life sample interval.</param>
    ''' <remarks>
    ''' <para>The lambda factor produces exponential decay on the last average value. The larger the value is, the smaller the decay will be (= value retainment).</para>
    ''' <para>The half-life sample interval is used to determine the weight (of the last average value) after some specific amount of time. e.g. when half-life sample interval is set
    ''' to 5 seconds, after five seconds, the weight of the last average value will be reduced to 1/2 of the original weight; after ten seconds it becomes 1/4 of the original weight;
    ''' after 25 seconds it becomes 1/32 of the original weight.</para>
    ''' <para>The lambda factor is dynamically adjusted based on the interval between the last sample and this sample.</para>
    ''' <para>Generally, half-life sample interval should be one to three times of the mean value of the call intervals of this method.</para>
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentiallyWeightedMovingAverageTimeIntervalUpdate(ByRef ewma As Double, value As Integer, currentSampleInterval As TimeSpan, halfLifeSampleInterval As TimeSpan)
        ' Lambda is recomputed from each call's interval, so irregularly spaced calls are weighted
        ' by elapsed time rather than by call count.
        ExponentiallyWeightedMovingAverageUpdate(ewma, value, GetExponentialMovingWeightedAverageLambdaByTimeInterval(currentSampleInterval, halfLifeSampleInterval))
    End Sub

    ''' <inheritdoc cref="ExponentiallyWeightedMovingAverageTimeIntervalUpdate(ByRef Double, Integer, TimeSpan, TimeSpan)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentiallyWeightedMovingAverageTimeIntervalUpdate(ByRef ewma As Double, value As Long, currentSampleInterval As TimeSpan, halfLifeSampleInterval As TimeSpan)
        ExponentiallyWeightedMovingAverageUpdate(ewma, value, GetExponentialMovingWeightedAverageLambdaByTimeInterval(currentSampleInterval, halfLifeSampleInterval))
    End Sub

    ''' <inheritdoc cref="ExponentiallyWeightedMovingAverageTimeIntervalUpdate(ByRef Double, Integer, TimeSpan, TimeSpan)"/>
    <Runtime.CompilerServices.Extension()>
    Public Sub ExponentiallyWeightedMovingAverageTimeIntervalUpdate(ByRef ewma As Double, value As Double, currentSampleInterval As TimeSpan, halfLifeSampleInterval As TimeSpan)
        ExponentiallyWeightedMovingAverageUpdate(ewma, value, GetExponentialMovingWeightedAverageLambdaByTimeInterval(currentSampleInterval, halfLifeSampleInterval))
    End Sub
#End Region

End Module

End Namespace
