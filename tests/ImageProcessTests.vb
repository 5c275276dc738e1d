Public Class ImageProcessTests

    <Fact>
    Sub BoxesForGaussGivesOddWidths()
        ' Every width is odd, so each box has a centre pixel. Sigma 0.5 gives width 1 for all
        ' three boxes.
        Assert.Equal({3, 3, 5}, BoxesForGauss(2, 3))
        Assert.Equal({1, 1, 1}, BoxesForGauss(0.5, 3))
    End Sub

    <Fact>
    Sub GaussianBySmoothingIsThreeBoxPasses()
        ' KernelSize 10 gives sigma 1.59 and widths 3, 3, 3: three 3-wide passes weigh 1, 3, 6, 7, 6, 3, 1 / 27.
        Dim w As Single() = {0, 1, 3, 6, 7, 6, 3, 1, 0}
        ' Convolving [1, 1, 1] with itself gives 1, 2, 3, 2, 1, and once more gives 1, 3, 6, 7, 6,
        ' 3, 1, over 27. The two-dimensional result is the product of two such rows, hence 27 * 27
        ' = 729. The zeros at the ends show the spread stops 3 pixels from (4, 4).
        Dim l_Smoothed As Single(,) = SmoothGuassianBySmoothJJJ(Impulse(9, 9, 4, 4), 10, 3)
        Dim l_Expected(8, 8) As Single
        For i As Integer = 0 To 8
            For j As Integer = 0 To 8
                l_Expected(i, j) = w(i) * w(j) / 729
            Next
        Next
        AssertArray(l_Expected, l_Smoothed)
    End Sub

    <Fact>
    Sub ImageDomainConvolutionPlacesTheKernel()
        ' Convolving a single impulse must copy the kernel around the impulse's position.
        AssertArray(Placed(6, 7, 2, 3, Ramp(3, 5)), ConvolutionCPUImageDomain(Impulse(6, 7, 2, 3), Ramp(3, 5)))
    End Sub

    <Fact>
    Sub ImageDomainConvolutionClampsAtTheBorder()
        Dim l_Image(4, 3) As Single
        For i As Integer = 0 To 4
            For j As Integer = 0 To 3
                l_Image(i, j) = 2
            Next
        Next
        ' The output stays 2 everywhere only if clamping fills every sample outside the image with
        ' a border value of 2 and the kernel's weights total 1.
        AssertArray(l_Image, ConvolutionCPUImageDomain(l_Image, Ramp(3, 5)))
    End Sub

    <Fact>
    Sub MirrorPaddingRepeatsTheEdgePixel()
        Dim l_Image As Single(,) = Ramp(3, 4)
        Dim l_Padded As Single(,) = PadArrayMirror(l_Image, 2, 1, 2, 1)
        ' Maps an index outside 0 to n - 1 back inside, repeating the edge pixel. For example,
        ' Mirror(-1, 3) = 0, Mirror(-2, 3) = 1 and Mirror(3, 3) = 2.
        Dim Mirror = Function(q As Integer, n As Integer) If(q < 0, -q - 1, If(q >= n, 2 * n - 1 - q, q))
        Assert.Equal(5, l_Padded.GetUpperBound(0))
        Assert.Equal(6, l_Padded.GetUpperBound(1))
        For i As Integer = 0 To 5
            For j As Integer = 0 To 6
                Assert.Equal(l_Image(Mirror(i - 2, 3), Mirror(j - 2, 4)), l_Padded(i, j))
            Next
        Next
        ' A missing array gives Nothing instead of an exception.
        Assert.Null(PadArrayMirror(Nothing, 1, 1, 1, 1))
    End Sub

    <Fact>
    Sub FftConvolutionPlacesTheKernel()
        ' Even image sizes with an odd, non-square kernel check placement along both axes.
        Dim l_Result As MeasurementF = ListConvolveNew(Ramp(3, 5), Measurement(Nothing, Impulse(6, 8, 2, 3), Nothing))
        AssertArray(Placed(6, 8, 2, 3, Ramp(3, 5)), l_Result.GetTristimulusArray(Y))
    End Sub

    <Fact>
    Sub FlatFrequencyResponseGivesTheImageBack()
        ' The image pads to 10 x 8; 1 / Sqrt(80) everywhere is the transform of a unit impulse.
        Dim l_Response(9, 7) As Single
        For i As Integer = 0 To 9
            For j As Integer = 0 To 7
                l_Response(i, j) = 1 / Math.Sqrt(80)
            Next
        Next
        ' A constant response keeps every frequency in the same ratio, so any scaling slip would
        ' show as a constant factor on the result.
        AssertArray(Ramp(6, 4), ListConvolveNewFreq(l_Response, Measurement(Nothing, Ramp(6, 4), Nothing)).GetTristimulusArray(Y))
    End Sub

    <Fact>
    Sub GpuTransformsRoundTrip()
        Dim l_Meas As MeasurementF = Measurement(Nothing, Ramp(4, 3), Nothing)
        ' The forward and inverse transforms share the same 1 / Sqrt(N) scaling, so the round trip
        ' must return the ramp itself.
        AssertArray(Ramp(4, 3), InverseFourierTransformGPU(FourierTransfomGPU(l_Meas)).GetTristimulusArray(Y))
        ' The first element is the sum, 1, scaled by 1 / Sqrt(12).
        Assert.Equal(1 / Math.Sqrt(12), PerformFFTGPU(Ramp(4, 3))(0).Re, 5)
        ' Both GPU transforms give Nothing for Nothing rather than throwing.
        Assert.Null(PerformFFTGPU(Nothing))
        Assert.Null(PerformInverseFFTGPU(Nothing, 4, 3))
    End Sub

    <Fact>
    Sub IppTransformIsTheDefaultTransform()
        Assert.Equal(MelbeviaCommonCS.Fourier.FourierTransform.Forward(Ramp(4, 3)), IppDFTForward(Ramp(4, 3)))
        Assert.Null(IppDFTForward(Nothing))
    End Sub

    <Fact>
    Sub ThresholdSmoothingAveragesCloseNeighboursOnly()
        ' One row of 5 columns; 100 is further than the threshold from its neighbours.
        Dim l_Row As Single(,) = {{1}, {3}, {5}, {100}, {7}}
        ' Traced with a 3 x 1 box and threshold 10, the first pass gives 2, 3, 4, 100, 7. The 100
        ' joins no mean, and at column 2 only 3 and 5 are averaged. The second pass gives 2.5, 3,
        ' 3.5, 100, 7.
        Dim l_Result As MeasurementF = SmoothGPU(Measurement(l_Row, l_Row, l_Row), TristimType.All, New Size(3, 1), 2, New Rectangle, 10)
        For t As Integer = 0 To 2
            AssertArray({{2.5}, {3}, {3.5}, {100}, {7}}, l_Result.GetTristimulusArray(t))
        Next
    End Sub

    <Fact>
    Sub ThresholdSmoothingLeavesOtherChannelsAndZeroIterationsAlone()
        Dim l_Row As Single(,) = {{1}, {3}, {5}, {100}, {7}}
        Dim l_Meas As MeasurementF = Measurement(l_Row, l_Row, l_Row)
        ' Choosing Y alone must leave X and Z as they were, and a count of 0 passes must leave the
        ' image unchanged.
        Dim l_Result As MeasurementF = SmoothGPU(l_Meas, TristimType.Y, New Size(3, 1), 1, New Rectangle, 10)
        AssertArray({{2}, {3}, {4}, {100}, {7}}, l_Result.GetTristimulusArray(Y))
        AssertArray(l_Row, l_Result.GetTristimulusArray(MeasurementBase.TristimlusType.X))
        AssertArray(l_Row, l_Result.GetTristimulusArray(MeasurementBase.TristimlusType.Z))
        AssertArray(l_Row, SmoothGPU(l_Meas, TristimType.All, New Size(3, 1), 0, New Rectangle, 10).GetTristimulusArray(Y))
    End Sub

End Class
