Imports System.Reflection
Imports System.Threading

''' <summary>
''' Every test that touches the kernel-transform cache or LookupGaussianKernelFFT, which are
''' shared state, is in this class. Each test uses its own kernel and padded image sizes.
''' </summary>
Public Class CacheAndConvolutionTests

    ''' <summary>
    ''' Builds a cache key from the four sizes and an optional kernel. CacheFindsEqualKeysOnly shows
    ''' that a key built afresh from equal values finds the stored entry, so no test here has to
    ''' keep the key object it stored under.
    ''' </summary>
    Private Shared Function Key(KernelWidth As Integer, KernelHeight As Integer, ImageWidth As Integer, ImageHeight As Integer, Optional Kernel As Single(,) = Nothing) As GaussianKernelInfo
        Return New GaussianKernelInfo With {.KernelWidth = KernelWidth, .KernelHeight = KernelHeight, .ImageWidth = ImageWidth, .ImageHeight = ImageHeight, .Kernel = Kernel}
    End Function

    <Fact>
    Sub GaussianBlurKeepsSizeSumAndPeak()
        ' GaussianFilter's kernel sums to 1, so a blur that keeps the 8 x 8 size must also keep
        ' the total of 100. Both Gaussian routines get the same measurement and must pass the same
        ' checks.
        Dim l_Meas As MeasurementF = Measurement(Nothing, Impulse(8, 8, 3, 3, 100), Nothing)
        For Each l_Blurred As Single(,) In {ListConvolveGaussianNew(New GaussianFilter(5), l_Meas), ListConvolveGaussianDP(New GaussianFilter(5), l_Meas)}
            Assert.Equal(7, l_Blurred.GetUpperBound(0))
            Assert.Equal(7, l_Blurred.GetUpperBound(1))
            Dim l_Sum As Double = 0
            For Each v As Single In l_Blurred
                l_Sum += v
                ' No value may exceed the one at (3, 3), so the peak stays where the input's
                ' single bright pixel was.
                Assert.True(v <= l_Blurred(3, 3))
            Next
            ' The third argument compares to two decimal places, which leaves room for Single
            ' rounding across 64 pixels.
            Assert.Equal(100, l_Sum, 2)
            Assert.True(l_Blurred(3, 3) > l_Blurred(2, 3))
        Next
    End Sub

    <Fact>
    Sub CacheFindsEqualKeysOnly()
        ' The cache returns the stored object itself, which Assert.Same checks. Key(4, 3, 2, 1)
        ' holds the same numbers in another order, and Key(1, 2, 3, 5) differs in one field only:
        ' neither may match.
        Dim l_Transform As MeasurementComplexF = Measurement(Nothing, Impulse(2, 2, 0, 0), Nothing).FourierTransform(Nothing)
        SetFFTDictionary(Key(1, 2, 3, 4), l_Transform)
        Assert.Same(l_Transform, GetDictionaryFFT(Key(1, 2, 3, 4)))
        Assert.Null(GetDictionaryFFT(Key(4, 3, 2, 1)))
        Assert.Null(GetDictionaryFFT(Key(1, 2, 3, 5)))
    End Sub

    <Fact>
    Sub CacheEvictsTheLeastRecentlyUsedWithinItsBudget()
        Dim l_Transform As MeasurementComplexF = Measurement(Nothing, Impulse(2, 2, 0, 0), Nothing).FourierTransform(Nothing)
        SetFFTDictionary(Key(1, 1, 1, 1), l_Transform)
        ' MAX_SIZE is read by reflection from the type that declares GaussianKernelInfo, so this
        ' test follows whatever budget that type sets.
        Dim l_Budget As ULong = GetType(GaussianKernelInfo).DeclaringType.GetField("MAX_SIZE", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        ' Each of A, B and C counts a little over a third of the budget: two fit, the third evicts.
        Dim l_Height As Integer = CInt(l_Budget \ 3UL \ 8UL \ 1024UL) + 1
        ' Widths 901, 902 and 903 make three distinct keys of the same size.
        Dim l_A As GaussianKernelInfo = Key(901, 1, 1024, l_Height)
        Dim l_B As GaussianKernelInfo = Key(902, 1, 1024, l_Height)
        Dim l_C As GaussianKernelInfo = Key(903, 1, 1024, l_Height)
        SetFFTDictionary(l_A, l_Transform)
        ' The pauses keep each store and lookup at a distinct time. Reading A again after B was
        ' stored leaves B as the least recently used.
        Thread.Sleep(20)
        SetFFTDictionary(l_B, l_Transform)
        Thread.Sleep(20)
        Assert.NotNull(GetDictionaryFFT(l_A))
        Thread.Sleep(20)
        ' Storing C pushes the total over the budget. B goes, and A, which was read after B was
        ' stored, stays.
        SetFFTDictionary(l_C, l_Transform)
        Assert.NotNull(GetDictionaryFFT(l_A))
        Assert.Null(GetDictionaryFFT(l_B))
        Assert.NotNull(GetDictionaryFFT(l_C))

        ' With 1024 columns, this height alone is over the whole budget, so the entry must not be
        ' kept at all.
        Dim l_TooLarge As GaussianKernelInfo = Key(904, 1, 1024, CInt(l_Budget \ 8UL \ 1024UL) + 1)
        SetFFTDictionary(l_TooLarge, l_Transform)
        Assert.Null(GetDictionaryFFT(l_TooLarge))
    End Sub

    <Fact>
    Sub LookupConvolutionGivesTheSameResultWithoutTheCache()
        Dim l_Kernel As Single(,) = Ramp(3, 5)
        Dim l_Meas As MeasurementF = Measurement(Nothing, Impulse(6, 6, 2, 3), Nothing)
        ' The padded image is 8 columns by 10 rows; the key holds rows first.
        Try
            ' With lookup off, the result must be the same and nothing may be cached. Finally
            ' restores True even when an assertion fails, so the other tests see the flag set.
            LookupGaussianKernelFFT = False
            AssertArray(Placed(6, 6, 2, 3, l_Kernel), ListConvolveNewLookup(l_Kernel, l_Meas).GetTristimulusArray(Y))
            Assert.Null(GetDictionaryFFT(Key(3, 5, 10, 8, l_Kernel)))
        Finally
            LookupGaussianKernelFFT = True
        End Try
        ' With lookup on, the same convolution leaves an entry under that kernel and padded size.
        AssertArray(Placed(6, 6, 2, 3, l_Kernel), ListConvolveNewLookup(l_Kernel, l_Meas).GetTristimulusArray(Y))
        Assert.NotNull(GetDictionaryFFT(Key(3, 5, 10, 8, l_Kernel)))
        ' Another kernel of the same size gets its own transform, not the cached one.
        AssertArray(l_Meas.GetTristimulusArray(Y), ListConvolveNewLookup(Impulse(3, 5, 1, 2), l_Meas).GetTristimulusArray(Y))
    End Sub

    <Fact>
    Sub CachedKernelConvolutionConvolvesEveryChannelOnCpuAndGpu()
        Dim l_Kernel As Single(,) = Ramp(5, 3)
        ' Each channel has its impulse at a different place, so a channel that used another
        ' channel's data would fail its own check.
        Dim l_Meas As MeasurementF = Measurement(Impulse(6, 6, 2, 2), Impulse(6, 6, 3, 2), Impulse(6, 6, 2, 3))
        ' Nothing selects the default transforms. The second run passes the GPU transform
        ' functions, and both runs must give the same placements.
        For Each l_Result As MeasurementF In {ListConvolveCacheKernelDFT(l_Kernel, l_Meas, Nothing, Nothing),
                                              ListConvolveCacheKernelDFT(l_Kernel, l_Meas, AddressOf PerformFFTGPU, AddressOf PerformInverseFFTGPU)}
            AssertArray(Placed(6, 6, 2, 2, l_Kernel), l_Result.GetTristimulusArray(MeasurementBase.TristimlusType.X))
            AssertArray(Placed(6, 6, 3, 2, l_Kernel), l_Result.GetTristimulusArray(Y))
            AssertArray(Placed(6, 6, 2, 3, l_Kernel), l_Result.GetTristimulusArray(MeasurementBase.TristimlusType.Z))
        Next
        ' An impulse kernel of the same 5 x 3 size must give the image back, so the result depends
        ' on the kernel's values and not only on its size.
        AssertArray(l_Meas.GetTristimulusArray(Y), ListConvolveCacheKernelDFT(Impulse(5, 3, 2, 1), l_Meas, Nothing, Nothing).GetTristimulusArray(Y))
    End Sub

    <Fact>
    Sub OddSizedImagesComeBackUnshifted()
        ' Odd sizes have no exact half, so an off-by-one in centring would move the impulse. Both
        ' the single-channel route and the three-channel route must return the image unchanged.
        Dim l_Kernel As Single(,) = Impulse(3, 3, 1, 1)
        Dim l_Image As Single(,) = Impulse(5, 5, 2, 2)
        AssertArray(l_Image, ListConvolveNew(l_Kernel, Measurement(Nothing, l_Image, Nothing)).GetTristimulusArray(Y))
        Dim l_Result As MeasurementF = ListConvolveCacheKernelDFT(l_Kernel, Measurement(l_Image, l_Image, l_Image), Nothing, Nothing)
        For t As Integer = 0 To 2
            AssertArray(l_Image, l_Result.GetTristimulusArray(t))
        Next
    End Sub

End Class
