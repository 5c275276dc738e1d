''' <summary>
''' Every test that touches the kernel-transform cache or LookupGaussianKernelFFT, which are
''' shared state, is in this class. The cache is keyed by sizes alone, so each test uses its own
''' kernel and image sizes.
''' </summary>
Public Class CacheAndConvolutionTests

    <Fact>
    Sub GaussianBlurKeepsSizeSumAndPeak()
        Dim l_Meas As MeasurementF = Measurement(Nothing, Impulse(8, 8, 3, 3, 100), Nothing)
        For Each l_Blurred As Single(,) In {ListConvolveGaussianNew(New GaussianFilter(5), l_Meas), ListConvolveGaussianDP(New GaussianFilter(5), l_Meas)}
            Assert.Equal(7, l_Blurred.GetUpperBound(0))
            Assert.Equal(7, l_Blurred.GetUpperBound(1))
            Dim l_Sum As Double = 0
            For Each v As Single In l_Blurred
                l_Sum += v
                Assert.True(v <= l_Blurred(3, 3))
            Next
            Assert.Equal(100, l_Sum, 2)
            Assert.True(l_Blurred(3, 3) > l_Blurred(2, 3))
        Next
    End Sub

End Class
