' Filters single-precision image arrays held in measurements. It offers FFT convolution with an
' image-sized kernel spectrum, Gaussian smoothing approximated by repeated box passes, zero and
' mirror padding, and adapters that send forward and inverse transforms to GPU or IPP routines.
' The convolution functions pad the Y channel (and also X and Z for XYZ content in
' ListConvolveCacheKernelDFT), zero-pad the kernel to the same size with its corner at the origin,
' multiply the two spectra, transform back, scale, crop to the input size and copy the input's
' centre. Kernel spectra live in module-level tables, reached through GetDictionaryFFT and
' SetFFTDictionary under one lock, so callers on several threads share one size-bounded cache.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports MelbeviaCommon
Imports MelbeviaCommonCS
Imports MelbeviaCommonCS.Fourier

Public Module ImageProcess

    ''' <summary>
    ''' Cache key for kernel transforms. GetHashCode uses the four sizes and Equals compares
    ''' them and the kernel's values, so equal keys always hash alike. The XOR hash makes any
    ''' reordering of the four values, or another kernel of the same size, collide, but Equals
    ''' still tells those keys apart.
    ''' </summary>
    Public Class GaussianKernelInfo
        Public Property KernelWidth As Integer
        Public Property KernelHeight As Integer
        Public Property ImageWidth As Integer
        Public Property ImageHeight As Integer
        Public Property Kernel As Single(,)

        ''' <summary>
        ''' Any object that is not a GaussianKernelInfo, Nothing included, is unequal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim kerInfo As GaussianKernelInfo = TryCast(obj, GaussianKernelInfo)
            If kerInfo Is Nothing Then
                Return False
            Else
                ' The size checks use And, so all four are evaluated, and AndAlso then skips the
                ' kernel scan when any size differs. Kernels match when they are the same array,
                ' both Nothing, or equal element by element, because Cast(Of Single) walks each
                ' 2-D array in row-major order.
                Return kerInfo.KernelWidth = KernelWidth And kerInfo.KernelHeight = KernelHeight And kerInfo.ImageWidth = ImageWidth And kerInfo.ImageHeight = ImageHeight AndAlso
                    (kerInfo.Kernel Is Kernel OrElse (kerInfo.Kernel IsNot Nothing AndAlso Kernel IsNot Nothing AndAlso kerInfo.Kernel.Cast(Of Single).SequenceEqual(Kernel.Cast(Of Single))))
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return KernelWidth.GetHashCode() Xor KernelHeight.GetHashCode() Xor ImageWidth.GetHashCode() Xor ImageHeight.GetHashCode()
        End Function

    End Class


    ''' <summary>
    ''' Kernel transforms keyed by size and kernel, with a parallel table of last access times
    ''' as OADate days. Both tables, and mGuassianDictionarySize, change only under
    ''' GaussianDictionaryLock.
    ''' </summary>
    Private mGaussianFFTDictionary As Dictionary(Of GaussianKernelInfo, MeasurementComplexF) = Nothing
    Private mGaussianFFTAccessTimeDictionary As Dictionary(Of GaussianKernelInfo, Double) = Nothing
    ''' <summary>
    ''' One lock covers both tables, the size total and the memory fields set on the first store,
    ''' and every read and write of them here happens inside SyncLock on it.
    ''' </summary>
    Private GaussianDictionaryLock As New Object
    ''' <summary>
    ''' Estimated bytes held, summed from ImageWidth × ImageHeight × 8 per entry. It grows only when
    ''' a transform is added and shrinks only on eviction, each time by that same formula.
    ''' </summary>
    Private mGuassianDictionarySize As ULong = 0

    ''' <summary>
    ''' When False, ListConvolveNewLookup neither reads nor writes the cache.
    ''' ListConvolveCacheKernelDFT does not check this flag and always uses the cache.
    ''' </summary>
    Public Property LookupGaussianKernelFFT As Boolean = True

    ''' <summary>
    ''' Returns the cached kernel spectrum, or Nothing on a miss or before anything was stored. A
    ''' hit gets the current time stamped on it, which moves it to the back of the eviction order
    ''' used in SetFFTDictionary.
    ''' </summary>
    Function GetDictionaryFFT(g1 As GaussianKernelInfo) As MeasurementComplexF
        Dim m As MeasurementComplexF = Nothing
        SyncLock (GaussianDictionaryLock)
            If mGaussianFFTDictionary IsNot Nothing Then
                If mGaussianFFTDictionary.ContainsKey(g1) Then
                    m = mGaussianFFTDictionary(g1)
                    If mGaussianFFTAccessTimeDictionary.ContainsKey(g1) Then
                        mGaussianFFTAccessTimeDictionary(g1) = Now.ToOADate()
                    End If
                End If
            End If
        End SyncLock
        Return m
    End Function

    ''' <summary>
    ''' Queried once, on the first store of a new key, and MAX_SIZE is derived from it at the same
    ''' moment. Neither value is refreshed later, so the budget reflects free memory at that first
    ''' store.
    ''' </summary>
    Private mAvailablePhysicalMemory As ULong = 0
    Private Const MIN_CACHE_SIZE As ULong = 268435456UL '1073741824 / 4 '256MB
    Private Const MIN_AVAILABLE_MEMORY_REQUIRED_FOR_STORAGE = &H20000000UL '512MB
    Private MAX_SIZE As ULong = 0

    Sub SetFFTDictionary(g1 As GaussianKernelInfo, m1 As MeasurementComplexF)
        SyncLock (GaussianDictionaryLock)
            If mGaussianFFTDictionary Is Nothing Then
                mGaussianFFTDictionary = New Dictionary(Of GaussianKernelInfo, MeasurementComplexF)
            End If
            If mGaussianFFTAccessTimeDictionary Is Nothing Then
                mGaussianFFTAccessTimeDictionary = New Dictionary(Of GaussianKernelInfo, Double)
            End If
            ' A key already present is left as it is: its stored transform is kept and its access
            ' time is not refreshed.
            If mGaussianFFTDictionary.ContainsKey(g1) = False Then
                If mAvailablePhysicalMemory = 0 Then
                    Try
                        mAvailablePhysicalMemory = (New Devices.ComputerInfo).AvailablePhysicalMemory
                    Catch ex As Exception
                        ' A failed query falls back to a value just above 512 MB, whose
                        ' thirty-second part (about 16 MB) is below the floor, so MAX_SIZE becomes
                        ' 256 MB.
                        mAvailablePhysicalMemory = MIN_AVAILABLE_MEMORY_REQUIRED_FOR_STORAGE + 1
                    End Try
                    ' The budget is one thirty-second of available memory, never less than 256 MB.
                    ' 8 GB free gives exactly 256 MB, 16 GB gives 512 MB, and 4 GB still gives the
                    ' 256 MB floor.
                    MAX_SIZE = Math.Max(CULng(mAvailablePhysicalMemory / 32), MIN_CACHE_SIZE)
                End If

                ' Estimated cost is 8 bytes per element of the padded image. A 512 × 512 key
                ' counts 2,097,152 bytes, so the 256 MB floor holds 128 such entries.
                Dim numBytesNewItem As ULong = g1.ImageWidth * g1.ImageHeight * 8
                Dim tempsize As ULong = numBytesNewItem + mGuassianDictionarySize
                Dim canStore As Boolean = True
                If (tempsize > MAX_SIZE) Then
                    canStore = False
                    ' Evicts the least recently used entries one at a time until the new item
                    ' fits. If the cache empties first, or anything throws, canStore stays False and
                    ' the new transform is not stored. An item larger than the whole budget is
                    ' therefore never cached.
                    While True
                        Try
                            ' Each pass rebuilds the access table as a new dictionary from the
                            ' entries in ascending time order, so the ElementAt(0) read below
                            ' finds the oldest access time. Evicting k entries therefore sorts the
                            ' table k times.
                            Dim tdic = From x As KeyValuePair(Of GaussianKernelInfo, Double) In mGaussianFFTAccessTimeDictionary Order By x.Value
                            mGaussianFFTAccessTimeDictionary = tdic.ToDictionary(Of GaussianKernelInfo, Double)(Function(x) x.Key, Function(x) x.Value)
                        Catch ex2 As Exception
                            Exit While
                        End Try

                        If mGaussianFFTAccessTimeDictionary.Count > 0 Then
                            Dim entry As KeyValuePair(Of GaussianKernelInfo, Double) = mGaussianFFTAccessTimeDictionary.ElementAt(0)
                            Dim ginfo As GaussianKernelInfo = entry.Key
                            ' The size is recomputed with the formula used at insertion, so the
                            ' unsigned total drops by exactly what this entry added.
                            Dim size As ULong = ginfo.ImageHeight * ginfo.ImageWidth * 8
                            Try
                                mGaussianFFTDictionary.Remove(ginfo)
                                mGaussianFFTAccessTimeDictionary.Remove(ginfo)
                                mGuassianDictionarySize -= size
                                tempsize = numBytesNewItem + mGuassianDictionarySize
                                If (tempsize <= MAX_SIZE) Then
                                    canStore = True
                                    Exit While
                                End If
                            Catch ex3 As Exception
                                Exit While
                            End Try
                        Else
                            Exit While
                        End If
                    End While
                End If
                ' The transform table is added to before the size is counted and the time is
                ' stamped. Any exception is swallowed, so the caller keeps its transform whether
                ' or not it was cached.
                If canStore = True Then
                    Try
                        mGaussianFFTDictionary.Add(g1, m1)
                        mGuassianDictionarySize += numBytesNewItem
                        mGaussianFFTAccessTimeDictionary.Add(g1, Now.ToOADate)
                    Catch exx As Exception

                    End Try
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Approximates a Gaussian blur by running number_averages square box smooths in sequence, each
    ''' pass working on the previous pass's output. BoxesForGauss picks the widths so that their
    ''' combined variance is close to sigma squared, and the result is the last pass's array.
    ''' </summary>
    Function SmoothGuassianBySmoothJJJ(InputArray As Single(,), KernelSize As Integer, number_averages As Integer) As Single(,)
        ' sigma is half the kernel size divided by pi; a KernelSize of 10 gives a sigma of about
        ' 1.59.
        Dim sigma As Double = (KernelSize / 2) / Math.PI
        Dim outarray As Single(,) = Nothing
        Dim kernal_widths As List(Of Integer) = BoxesForGauss(sigma, number_averages)

        Dim _InputArray As Single(,) = InputArray
        ' For KernelSize 10 with three passes, BoxesForGauss returns [3, 3, 3], so the input is
        ' smoothed three times by a 3 × 3 box.
        For i As Integer = 0 To number_averages - 1
            Dim KernelWidth As Integer = kernal_widths(i)
            Dim KernelHeight As Integer = KernelWidth
            outarray = MelbeviaCommonCS.ImageProcessUnSafe.JJJWSmoothFLargeNT(_InputArray, New Drawing.Size(KernelWidth, KernelHeight), New Rectangle)
            _InputArray = outarray
        Next
        Return outarray
    End Function

    ''' <summary>
    ''' Chooses n odd box widths whose summed variances approximate sigma squared, using the fact
    ''' that a box of width w has variance (w² − 1) / 12. The first m boxes use the lower width wl
    ''' and the rest use the upper width wu = wl + 2.
    ''' </summary>
    Function BoxesForGauss(sigma As Double, n As Integer) As List(Of Integer)
        Dim kernel_widths As New List(Of Integer)
        ' The ideal common width is sqrt(12σ²/n + 1). It is floored and, if even, lowered by one
        ' so that each box is odd and has a centre element. For positive n the radicand is at
        ' least 1, so wl is at least 1.
        Dim wl As Integer = Math.Floor(Math.Sqrt(12 * sigma * sigma / n + 1))
        If wl Mod 2 = 0 Then
            wl -= 1
        End If
        Dim wu As Integer = wl + 2


        ' m is the count of narrow boxes that solves m·wl² + (n − m)·wu² = 12σ² + n, and assigning
        ' it to Integer rounds rather than truncates. For σ = 5/π and n = 3: wl = 3, wu = 5, m =
        ' (30.40 − 27 − 36 − 9) / −16 ≈ 2.60, which rounds to 3, so all three widths are 3.
        Dim m As Integer = (12 * sigma * sigma - n * wl * wl - 4 * n * wl - 3 * n) / (-4 * wl - 4)

        For i As Integer = 0 To n - 1
            If i < m Then
                kernel_widths.Add(wl)
            Else
                kernel_widths.Add(wu)
            End If
        Next
        Return kernel_widths
    End Function

    ''' <summary>
    ''' Direct spatial convolution on the CPU through native code. The output is the size of the
    ''' input, and dimension 0 is passed as width and dimension 1 as height for both the image and
    ''' the kernel.
    ''' </summary>
    Function ConvolutionCPUImageDomain(InputArray As Single(,), KernalArray As Single(,)) As Single(,)
        Dim widthimg As Integer = (InputArray.GetUpperBound(0) + 1)
        Dim heightimg As Integer = (InputArray.GetUpperBound(1) + 1)
        Dim widthkernal As Integer = (KernalArray.GetUpperBound(0) + 1)
        Dim heightkernal As Integer = (KernalArray.GetUpperBound(1) + 1)

        Dim outarray(widthimg - 1, heightimg - 1) As Single

        ' The three arrays are pinned so the garbage collector cannot move them while native code
        ' reads and writes through their raw addresses. The Finally block frees all three handles
        ' even if the native call throws.
        Dim pinned_in1 As GCHandle = GCHandle.Alloc(InputArray, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim pinned_out1 As GCHandle = GCHandle.Alloc(outarray, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim pinned_kernal1 As GCHandle = GCHandle.Alloc(KernalArray, System.Runtime.InteropServices.GCHandleType.Pinned)
        Try

            Dim ptrConvoutput As IntPtr = pinned_out1.AddrOfPinnedObject()
            Dim ptrConvinput As IntPtr = pinned_in1.AddrOfPinnedObject()
            Dim ptrConvkernal As IntPtr = pinned_kernal1.AddrOfPinnedObject()

            Melbevia.Gpu.CudaInterface.convolutionClampToBorderCPU(ptrConvoutput, ptrConvinput, ptrConvkernal, widthimg, heightimg, widthkernal, heightkernal, heightkernal, widthkernal)
        Finally
            pinned_in1.Free()
            pinned_out1.Free()
            pinned_kernal1.Free()
        End Try
        Return outarray
    End Function

    ''' <summary>
    ''' Convolves Y through the uncached ListConvolveNew, then passes the result through
    ''' AdjustMeasurement with the same kernel before returning the Y array. ListConvolveGaussianNew
    ''' below skips that adjustment and uses the cached kernel spectrum instead.
    ''' </summary>
    Function ListConvolveGaussianDP(lpf As GaussianFilter, m3 As MeasurementF) As Single(,)
        Dim m As MeasurementF = ImageProcess.ListConvolveNew(lpf.Kernel, m3)
        Return MelbeviaCommon.ImageProcess.AdjustMeasurement(lpf.Kernel, m, Nothing, Nothing).GetTristimulusArrayF(MeasurementBase.TristimlusType.Y)
    End Function


    Function ListConvolveGaussianNew(lpf As GaussianFilter, m3 As MeasurementF) As Single(,)
        Return ImageProcess.ListConvolveNewLookup(lpf.Kernel, m3).GetTristimulusArrayF(MeasurementBase.TristimlusType.Y)
    End Function

    ''' <summary>
    ''' Replaces the caller's array with a new zero-filled one enlarged by the given borders, with
    ''' the original values placed at offset (BorderLeft, BorderTop). The array passed in is not
    ''' written, and Nothing stays Nothing.
    ''' </summary>
    Friend Sub PadArray(ByRef ImageArray As Single(,), BorderLeft As Integer, BorderRight As Integer, BorderTop As Integer, BorderBottom As Integer)

        If ImageArray Is Nothing Then
            Exit Sub
        End If
        Dim l_NbrCols As Integer = (ImageArray.GetUpperBound(0) + 1)
        Dim l_NbrRows As Integer = (ImageArray.GetUpperBound(1) + 1)
        Dim l_NewNbrCols As Integer = (ImageArray.GetUpperBound(0) + BorderRight + BorderLeft + 1)
        Dim l_NewNbrRows As Integer = (ImageArray.GetUpperBound(1) + BorderTop + BorderBottom + 1)

        Dim l_OutArray(l_NewNbrCols - 1, l_NewNbrRows - 1) As Single

        For i As Integer = 0 To ImageArray.GetUpperBound(0)
            ' Array.Copy treats a 2-D array as flat in row-major order, so each first-index slice
            ' i is l_NbrRows contiguous values. For a 3 × 4 input with borders left 1, right 1,
            ' top 2 and bottom 0, the output is 5 × 6, and slice 0 starts at flat offset (0 + 1) ×
            ' 6 + 2 = 8, which is element (1, 2).
            Array.Copy(ImageArray, i * l_NbrRows, l_OutArray, (i + BorderLeft) * l_NewNbrRows + BorderTop, l_NbrRows)
        Next
        ImageArray = l_OutArray
    End Sub

    ''' <summary>
    ''' Like PadArray, but it returns a new array and fills the borders by reflection, with the edge
    ''' element repeated. With BorderLeft 2, output columns 1 and 0 receive source columns 0 and 1,
    ''' so source column 0 appears at output columns 1 and 2. Borders wider than the image push the
    ''' reflected indices outside the source and throw.
    ''' </summary>
    Function PadArrayMirror(ImageArray As Single(,), BorderLeft As Integer, BorderRight As Integer, BorderTop As Integer, BorderBottom As Integer) As Single(,)
        If ImageArray Is Nothing Then
            Return Nothing
        End If
        Dim l_NbrCols As Integer = (ImageArray.GetUpperBound(0) + 1)
        Dim l_NbrRows As Integer = (ImageArray.GetUpperBound(1) + 1)
        Dim l_NewNbrCols As Integer = (ImageArray.GetUpperBound(0) + BorderRight + BorderLeft + 1)
        Dim l_NewNbrRows As Integer = (ImageArray.GetUpperBound(1) + BorderTop + BorderBottom + 1)

        Dim l_OutArray(l_NewNbrCols - 1, l_NewNbrRows - 1) As Single

        For i As Integer = 0 To ImageArray.GetUpperBound(0)
            Array.Copy(ImageArray, i * l_NbrRows, l_OutArray, (i + BorderLeft) * l_NewNbrRows + BorderTop, l_NbrRows)
        Next
        If (BorderLeft > 0) Then
            For i As Integer = 0 To BorderLeft - 1
                Array.Copy(ImageArray, i * l_NbrRows, l_OutArray, (-i + BorderLeft - 1) * l_NewNbrRows + BorderTop, l_NbrRows)
            Next
        End If
        ' Output column l_NbrCols + BorderLeft + i takes source column l_NbrCols − 1 − i, so the
        ' last column is repeated just as the first one is on the left.
        If (BorderRight > 0) Then
            For i As Integer = 0 To BorderRight - 1
                Array.Copy(ImageArray, (-i + l_NbrCols - 1) * l_NbrRows, l_OutArray, (i + l_NbrCols + BorderLeft) * l_NewNbrRows + BorderTop, l_NbrRows)
            Next
        End If
        ' The top and bottom strips cover only the original columns. The four corner blocks are
        ' filled afterwards, each mirrored in both directions from the matching source corner.
        If (BorderTop > 0) Then
            For i As Integer = 0 To ImageArray.GetUpperBound(0)
                For j As Integer = 0 To BorderTop - 1
                    l_OutArray(i + BorderLeft, BorderTop - j - 1) = ImageArray(i, j)
                Next
            Next
        End If
        If (BorderBottom > 0) Then
            For i As Integer = 0 To ImageArray.GetUpperBound(0)
                For j As Integer = 0 To BorderBottom - 1
                    l_OutArray(i + BorderLeft, BorderTop + l_NbrRows + j) = ImageArray(i, l_NbrRows - j - 1)
                Next
            Next
        End If
        If (BorderTop > 0) AndAlso (BorderLeft > 0) Then
            For i As Integer = 0 To BorderLeft - 1
                For j As Integer = 0 To BorderTop - 1
                    l_OutArray(-i + BorderLeft - 1, BorderTop - j - 1) = ImageArray(i, j)
                Next
            Next
        End If
        If (BorderTop > 0) AndAlso (BorderRight > 0) Then
            For i As Integer = 0 To BorderRight - 1
                For j As Integer = 0 To BorderTop - 1
                    l_OutArray(i + l_NbrCols + BorderLeft, BorderTop - j - 1) = ImageArray(-i + l_NbrCols - 1, j)
                Next
            Next
        End If
        If (BorderBottom > 0) AndAlso (BorderLeft > 0) Then
            For i As Integer = 0 To BorderLeft - 1
                For j As Integer = 0 To BorderBottom - 1
                    l_OutArray(-i + BorderLeft - 1, BorderTop + l_NbrRows + j) = ImageArray(i, l_NbrRows - 1 - j)
                Next
            Next
        End If
        If (BorderBottom > 0) AndAlso (BorderRight > 0) Then
            For i As Integer = 0 To BorderRight - 1
                For j As Integer = 0 To BorderBottom - 1
                    l_OutArray(i + l_NbrCols + BorderLeft, BorderTop + l_NbrRows + j) = ImageArray(-i + l_NbrCols - 1, l_NbrRows - 1 - j)
                Next
            Next
        End If
        Return l_OutArray
    End Function

    ''' <summary>
    ''' Convolves a measurement with a kernel through caller-supplied forward and inverse
    ''' transforms, reusing a cached kernel spectrum when one exists. XYZ content pads and
    ''' transforms all three channels against a kernel spectrum built from a Y-sized buffer, and any
    ''' other content uses Y alone. ListConvolveNewLookup and ListConvolveNew pass Nothing as the
    ''' transform method where this function passes the caller's delegates.
    ''' </summary>
    Function ListConvolveCacheKernelDFT(Kernel As Single(,), Measurement As MeasurementF,
                             forwardMethod As FourierTransform.ForwardFourierTransformDelegate,
                             inverseMethod As InverseFourierTransform.InverseFourierTransformDelegate) As MeasurementF
        Dim retMeas As MeasurementF = Nothing
        Dim l_MeasBorder As MeasurementF = Measurement.Clone()

        Dim l_NbrKerCols As Integer = (Kernel.GetUpperBound(0) + 1)
        Dim l_NbrKerRows As Integer = (Kernel.GetUpperBound(1) + 1)

        ' The left and top borders are half the kernel size, and one more element goes on the
        ' right (bottom) when the image dimension is odd, which makes every padded dimension even.
        ' For 101 columns and a 9-wide kernel, 4 + 101 + 5 = 110. With 102 columns, 4 + 102 + 4 =
        ' 110 as well, so both sizes share one cache entry.
        Dim l_borderleft As Integer = l_NbrKerCols \ 2
        Dim l_borderright As Integer = l_NbrKerCols \ 2 + (If(l_MeasBorder.NbrCols Mod 2 = 1, 1, 0))
        Dim l_bordertop As Integer = l_NbrKerRows \ 2
        Dim l_borderbottom As Integer = l_NbrKerRows \ 2 + (If(l_MeasBorder.NbrRows Mod 2 = 1, 1, 0))

        Dim ConvolutionRectangle As Rectangle
        If Measurement.Content = MeasurementBase.MeasurementContentType.TristimulusXYZ Then
            Dim tris_arrayX As Single(,) = l_MeasBorder.GetTristimulusArray(MeasurementBase.TristimlusType.X)
            Dim tris_arrayY As Single(,) = l_MeasBorder.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
            Dim tris_arrayZ As Single(,) = l_MeasBorder.GetTristimulusArray(MeasurementBase.TristimlusType.Z)
            ' PadArray swaps each local reference for a new padded array, so the arrays returned
            ' by the clone are not written. SetTristimulusArrays then installs the padded ones.
            PadArray(tris_arrayX, l_borderleft, l_borderright, l_bordertop, l_borderbottom)
            PadArray(tris_arrayY, l_borderleft, l_borderright, l_bordertop, l_borderbottom)
            PadArray(tris_arrayZ, l_borderleft, l_borderright, l_bordertop, l_borderbottom)

            l_MeasBorder.SetTristimulusArrays(tris_arrayX, tris_arrayY, tris_arrayZ)

            Dim fft1 As MeasurementComplexF = l_MeasBorder.FourierTransform(forwardMethod)
            Dim ffft1 As MeasurementComplexF = Nothing
            ' The cache key holds the kernel size, a copy of the kernel and the padded image
            ' size. ImageWidth takes NbrRows and ImageHeight takes NbrCols here, as in the
            ' other lookups in this module, and a new caller must fill them the same way or its
            ' keys will not match.
            Dim gaussInfo1 As New GaussianKernelInfo
            gaussInfo1.KernelWidth = l_NbrKerCols
            gaussInfo1.KernelHeight = l_NbrKerRows
            gaussInfo1.ImageWidth = l_MeasBorder.NbrRows
            gaussInfo1.ImageHeight = l_MeasBorder.NbrCols
            gaussInfo1.Kernel = Kernel.Clone()
            ffft1 = ImageProcess.GetDictionaryFFT(gaussInfo1)

            If ffft1 Is Nothing Then
                ' On a miss the kernel is copied into a buffer and zero-padded on the right and
                ' bottom only, so it sits at the origin of an array as large as the padded image.
                ' This gives both spectra the same size for the pointwise product, and the new
                ' spectrum is stored for later calls with an equal key.
                Dim newbuff(Kernel.GetUpperBound(0), Kernel.GetUpperBound(1)) As Single
                Array.Copy(Kernel, newbuff, Kernel.Length)
                PadArray(newbuff, 0, tris_arrayY.GetUpperBound(0) + 1 - l_NbrKerCols, 0, tris_arrayY.GetUpperBound(1) + 1 - l_NbrKerRows)

                Dim tempMEasurement1 As MeasurementF = l_MeasBorder.CloneBase()
                tempMEasurement1.SetTristimulusArrays(Nothing, newbuff, Nothing)
                ffft1 = tempMEasurement1.FourierTransform(forwardMethod)
                ImageProcess.SetFFTDictionary(gaussInfo1, ffft1)
            End If

            Dim conv1 As MeasurementComplexF = ffft1 * fft1

            ' The scale factor is the square root of the product spectrum's element count, for
            ' example 110 for a 110 × 110 padded image. It is applied to each channel after the
            ' inverse transform.
            Dim iscale As Double = Math.Sqrt(conv1.NbrCols * conv1.NbrRows)
            retMeas = conv1.FourierTransform(inverseMethod)

            ' One task runs per channel, with indices 0 to 2 passed as the tristimulus selector. A
            ' channel that the inverse result lacks comes back as Nothing and is skipped.
            Parallel.For(0, 3, Sub(Tris As Integer)
                                   Dim arr1 As Single(,) = retMeas.GetTristimulusArray(Tris)
                                   If arr1 IsNot Nothing Then
                                       MelbeviaCommonCS.UnSafe.ScaleArray(arr1, iscale)
                                   End If
                               End Sub)
        Else
            ' For non-XYZ content only Y is padded, transformed and scaled, and X and Z are set to
            ' Nothing in the working copy.
            Dim tris_arrayY As Single(,) = l_MeasBorder.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
            PadArray(tris_arrayY, l_borderleft, l_borderright, l_bordertop, l_borderbottom)
            l_MeasBorder.SetTristimulusArrays(Nothing, tris_arrayY, Nothing)

            Dim fft1 As MeasurementComplexF = l_MeasBorder.FourierTransform(forwardMethod)
            Dim ffft1 As MeasurementComplexF = Nothing
            Dim gaussInfo1 As New GaussianKernelInfo
            gaussInfo1.KernelWidth = l_NbrKerCols
            gaussInfo1.KernelHeight = l_NbrKerRows
            gaussInfo1.ImageWidth = l_MeasBorder.NbrRows
            gaussInfo1.ImageHeight = l_MeasBorder.NbrCols
            gaussInfo1.Kernel = Kernel.Clone()
            ffft1 = ImageProcess.GetDictionaryFFT(gaussInfo1)

            If ffft1 Is Nothing Then
                Dim newbuff(Kernel.GetUpperBound(0), Kernel.GetUpperBound(1)) As Single
                Array.Copy(Kernel, newbuff, Kernel.Length)
                PadArray(newbuff, 0, tris_arrayY.GetUpperBound(0) + 1 - l_NbrKerCols, 0, tris_arrayY.GetUpperBound(1) + 1 - l_NbrKerRows)

                Dim tempMEasurement1 As MeasurementF = l_MeasBorder.CloneBase()
                tempMEasurement1.SetTristimulusArrays(Nothing, newbuff, Nothing)
                ffft1 = tempMEasurement1.FourierTransform(forwardMethod)
                ImageProcess.SetFFTDictionary(gaussInfo1, ffft1)
            End If

            Dim conv1 As MeasurementComplexF = ffft1 * fft1
            Dim iscale As Double = Math.Sqrt(conv1.NbrCols * conv1.NbrRows)
            retMeas = conv1.FourierTransform(inverseMethod)

            Dim arr1 As Single(,) = retMeas.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
            If arr1 IsNot Nothing Then
                MelbeviaCommonCS.UnSafe.ScaleArray(arr1, iscale)
            End If
        End If
        ' The kernel is padded at the origin, so the result is shifted by its centre, the left
        ' (top) border, on top of the image's own offset: the crop starts at twice that border.
        ConvolutionRectangle = New Rectangle(l_borderleft + l_borderleft, l_bordertop + l_bordertop, Measurement.NbrCols - 1, Measurement.NbrRows - 1)
        retMeas.Crop(ConvolutionRectangle)

        ' The cropped result takes the input's CenterCol and CenterRow.
        retMeas.CenterCol = Measurement.CenterCol
        retMeas.CenterRow = Measurement.CenterRow
        Return retMeas
    End Function

    ''' <summary>
    ''' Y-only form of ListConvolveCacheKernelDFT that passes Nothing as the transform method. It
    ''' uses the same padding, key layout, scaling and crop, and LookupGaussianKernelFFT decides
    ''' whether the cache is read and filled.
    ''' </summary>
    Function ListConvolveNewLookup(Kernel As Single(,), Measurement As MeasurementF) As MeasurementF
        Dim l_MeasBorder As MeasurementF = Measurement.Clone()

        Dim l_NbrKerCols As Integer = (Kernel.GetUpperBound(0) + 1)
        Dim l_NbrKerRows As Integer = (Kernel.GetUpperBound(1) + 1)

        Dim l_borderleft As Integer = l_NbrKerCols \ 2
        Dim l_borderright As Integer = l_NbrKerCols \ 2 + (If(l_MeasBorder.NbrCols Mod 2 = 1, 1, 0))
        Dim l_bordertop As Integer = l_NbrKerRows \ 2
        Dim l_borderbottom As Integer = l_NbrKerRows \ 2 + (If(l_MeasBorder.NbrRows Mod 2 = 1, 1, 0))

        Dim tris_arrayY1 As Single(,) = l_MeasBorder.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
        PadArray(tris_arrayY1, l_borderleft, l_borderright, l_bordertop, l_borderbottom)
        l_MeasBorder.SetTristimulusArrays(Nothing, tris_arrayY1, Nothing)

        Dim fftlookup1 As MeasurementComplexF = Nothing
        Dim gaussInfo1 As New GaussianKernelInfo
        gaussInfo1.KernelWidth = l_NbrKerCols
        gaussInfo1.KernelHeight = l_NbrKerRows
        gaussInfo1.ImageWidth = l_MeasBorder.NbrRows
        gaussInfo1.ImageHeight = l_MeasBorder.NbrCols
        gaussInfo1.Kernel = Kernel.Clone()

        If ImageProcess.LookupGaussianKernelFFT = True Then
            fftlookup1 = ImageProcess.GetDictionaryFFT(gaussInfo1)
        End If

        ' When lookup is off, or on a miss, the kernel spectrum is built as in
        ' ListConvolveCacheKernelDFT. It is stored only while lookup is enabled.
        If fftlookup1 Is Nothing Then
            Dim newbuff(Kernel.GetUpperBound(0), Kernel.GetUpperBound(1)) As Single
            Array.Copy(Kernel, newbuff, Kernel.Length)
            PadArray(newbuff, 0, tris_arrayY1.GetUpperBound(0) + 1 - l_NbrKerCols, 0, tris_arrayY1.GetUpperBound(1) + 1 - l_NbrKerRows)
            Dim tempMEasurement1 As MeasurementF = l_MeasBorder.CloneBase()
            tempMEasurement1.SetTristimulusArrays(Nothing, newbuff, Nothing)
            fftlookup1 = tempMEasurement1.FourierTransform(Nothing)
            If ImageProcess.LookupGaussianKernelFFT = True Then
                ImageProcess.SetFFTDictionary(gaussInfo1, fftlookup1)
            End If
        End If


        Dim fft1 As MeasurementComplexF = l_MeasBorder.FourierTransform(Nothing)
        Dim conv1 As MeasurementComplexF = fftlookup1 * fft1
        Dim retMeas As MeasurementF = conv1.FourierTransform(Nothing)

        Dim iscale As Double = Math.Sqrt(conv1.NbrCols * conv1.NbrRows)

        Dim arr1 As Single(,) = retMeas.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
        If arr1 IsNot Nothing Then
            MelbeviaCommonCS.UnSafe.ScaleArray(arr1, iscale)
        End If
        Dim ConvolutionRectangle As Rectangle

        ' The crop starts at twice the left and top borders, as in ListConvolveCacheKernelDFT.
        ConvolutionRectangle = New Rectangle(l_borderleft + l_borderleft, l_bordertop + l_bordertop, Measurement.NbrCols - 1, Measurement.NbrRows - 1)
        retMeas.Crop(ConvolutionRectangle)

        retMeas.CenterCol = Measurement.CenterCol
        retMeas.CenterRow = Measurement.CenterRow

        Return retMeas
    End Function

    ''' <summary>
    ''' Runs the measurement's forward transform with PerformFFTGPU as the per-array method.
    ''' </summary>
    Function FourierTransfomGPU(m As MeasurementF) As MeasurementComplexF
        Return m.FourierTransform(AddressOf ImageProcess.PerformFFTGPU)
    End Function

    ''' <summary>
    ''' Computes the forward DFT of one array on the GPU, then copies the GPU's complex values field
    ''' by field into a new ComplexF array of the same length. Nothing in gives Nothing out.
    ''' </summary>
    Function PerformFFTGPU(imgarray As Single(,)) As MelbeviaCommonCS.Fourier.ComplexF()
        If imgarray Is Nothing Then
            Return Nothing
        End If

        Dim fftoutput() As Melbevia.Gpu.GPU.Complex_f

        fftoutput = Melbevia.Gpu.GPU.DoForwardDFT(imgarray)

        Dim out1(fftoutput.GetUpperBound(0)) As ComplexF
        For i As Integer = 0 To fftoutput.GetUpperBound(0)
            out1(i).Re = fftoutput(i).Re
            out1(i).Im = fftoutput(i).Im
        Next

        Return out1

    End Function

    ''' <summary>
    ''' Inverse counterpart: it copies the ComplexF values into the GPU's complex type, then lets
    ''' the GPU routine rebuild a number_columns × number_rows array.
    ''' </summary>
    Function PerformInverseFFTGPU(imgarray() As MelbeviaCommonCS.Fourier.ComplexF, number_columns As Integer, number_rows As Integer) As Single(,)
        If imgarray Is Nothing Then
            Return Nothing
        End If
        Dim tempfftoutput(imgarray.GetUpperBound(0)) As Melbevia.Gpu.GPU.Complex_f
        For i As Integer = 0 To imgarray.GetUpperBound(0)
            tempfftoutput(i).Re = imgarray(i).Re
            tempfftoutput(i).Im = imgarray(i).Im
        Next

        Return Melbevia.Gpu.GPU.DoInverseDFT(tempfftoutput, number_columns, number_rows)
    End Function

    ''' <summary>
    ''' Runs the measurement's inverse transform with PerformInverseFFTGPU as the per-array method.
    ''' </summary>
    Function InverseFourierTransformGPU(m As MeasurementComplexF) As MeasurementF
        Return m.FourierTransform(AddressOf ImageProcess.PerformInverseFFTGPU)
    End Function

    ''' <summary>
    ''' Computes the forward DFT through an ippDFT instance built for the array. Nothing in gives
    ''' Nothing out.
    ''' </summary>
    Function IppDFTForward(imgArr As Single(,)) As MelbeviaCommonCS.Fourier.ComplexF()
        If imgArr Is Nothing Then
            Return Nothing
        End If
        Dim IppDFT1 As New MelbeviaCommonCS.Fourier.ippDFT(imgArr)

        Return IppDFT1.Forward()
    End Function

    ''' <summary>
    ''' Uncached Y-only convolution that recomputes the kernel spectrum on every call and never
    ''' touches the cache. Padding, scaling and crop work as in ListConvolveNewLookup.
    ''' </summary>
    Public Function ListConvolveNew(Kernel As Single(,), Measurement As MeasurementF) As MeasurementF
        Dim l_MeasBorder As MeasurementF = Measurement.Clone()

        Dim l_NbrKerCols As Integer = (Kernel.GetUpperBound(0) + 1)
        Dim l_NbrKerRows As Integer = (Kernel.GetUpperBound(1) + 1)

        Dim l_borderleft As Integer = l_NbrKerCols \ 2
        Dim l_borderright As Integer = l_NbrKerCols \ 2 + (If(l_MeasBorder.NbrCols Mod 2 = 1, 1, 0))
        Dim l_bordertop As Integer = l_NbrKerRows \ 2
        Dim l_borderbottom As Integer = l_NbrKerRows \ 2 + (If(l_MeasBorder.NbrRows Mod 2 = 1, 1, 0))

        Dim tris_arrayY1 As Single(,) = l_MeasBorder.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
        PadArray(tris_arrayY1, l_borderleft, l_borderright, l_bordertop, l_borderbottom)
        l_MeasBorder.SetTristimulusArrays(Nothing, tris_arrayY1, Nothing)

        Dim newbuff(Kernel.GetUpperBound(0), Kernel.GetUpperBound(1)) As Single
        Array.Copy(Kernel, newbuff, Kernel.Length)
        PadArray(newbuff, 0, tris_arrayY1.GetUpperBound(0) + 1 - l_NbrKerCols, 0, tris_arrayY1.GetUpperBound(1) + 1 - l_NbrKerRows)
        Dim tempMEasurement1 As MeasurementF = l_MeasBorder.CloneBase()

        tempMEasurement1.SetTristimulusArrays(Nothing, newbuff, Nothing)


        Dim fft1 As MeasurementComplexF = l_MeasBorder.FourierTransform(Nothing)
        Dim fft2 As MeasurementComplexF = tempMEasurement1.FourierTransform(Nothing)
        Dim conv1 As MeasurementComplexF = fft2 * fft1



        Dim retMeas As MeasurementF
        retMeas = conv1.FourierTransform(Nothing)

        Dim iscale As Double = Math.Sqrt(conv1.NbrCols * conv1.NbrRows)
        Dim arr1 As Single(,) = retMeas.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
        If arr1 IsNot Nothing Then
            MelbeviaCommonCS.UnSafe.ScaleArray(arr1, iscale)
        End If

        Dim ConvolutionRectangle = New Rectangle(l_borderleft + l_borderleft, l_bordertop + l_bordertop, Measurement.NbrCols - 1, Measurement.NbrRows - 1)

        retMeas.Crop(ConvolutionRectangle)

        retMeas.CenterCol = Measurement.CenterCol
        retMeas.CenterRow = Measurement.CenterRow
        Return retMeas

    End Function

    ''' <summary>
    ''' Filters with a response given directly in the frequency domain. The image is padded to
    ''' fResp's size, transformed, multiplied by fResp taken as real values with zero imaginary
    ''' parts, transformed back, scaled, and cropped to the region that ApplyPadding returned.
    ''' </summary>
    Public Function ListConvolveNewFreq(fResp As Single(,), Measurement As MeasurementF) As MeasurementF
        Dim l_Meas As MeasurementF = Measurement.Clone()
        ' The padding is split roughly in half. With a 128-column fResp and 101 image columns, the
        ' pad is 27, giving left 13 and right 13 + 1, so 13 + 101 + 14 = 128.
        Dim l_padCols As Integer = (fResp.GetUpperBound(0) - Measurement.NbrCols + 1)
        Dim l_padRows As Integer = (fResp.GetUpperBound(1) - Measurement.NbrRows + 1)

        Dim l_borderleft As Integer = l_padCols \ 2
        Dim l_borderright As Integer = l_padCols \ 2 + (If(l_Meas.NbrCols Mod 2 = 1, 1, 0))
        Dim l_bordertop As Integer = l_padRows \ 2
        Dim l_borderbottom As Integer = l_padRows \ 2 + (If(l_Meas.NbrRows Mod 2 = 1, 1, 0))

        ' The borders go to ApplyPadding as one "left,right,top,bottom" string, and the rectangle
        ' it returns marks the original image inside the padded one.
        Dim ss As String = l_borderleft & "," & l_borderright & "," & l_bordertop & "," & l_borderbottom
        Dim region1 As Rectangle = MelbeviaCommon.MoireRegionFilter.ApplyPadding(l_Meas, ss)


        Dim fft1 As MeasurementComplexF = l_Meas.FourierTransform(Nothing)
        ' The clone of the image spectrum serves as a template of the right size, and its data is
        ' replaced by SetDataArrays below.
        Dim l_FRespMeas As MeasurementComplexF = fft1.Clone(True)
        Dim l_FRespArr(l_FRespMeas.NbrCols * l_FRespMeas.NbrRows - 1) As ComplexF

        ' The flat array is filled with the column index varying fastest (i + j × NbrCols),
        ' reading fResp(i, j). So fResp's first dimension must span the transform's columns and
        ' its second dimension its rows.
        For i As Integer = 0 To l_FRespMeas.NbrCols - 1
            For j As Integer = 0 To l_FRespMeas.NbrRows - 1
                l_FRespArr(i + j * l_FRespMeas.NbrCols).Re = fResp(i, j)
            Next
        Next
        l_FRespMeas.SetDataArrays(Nothing, l_FRespArr, Nothing, l_FRespMeas.NbrCols, l_FRespMeas.NbrRows)

        Dim conv1 As MeasurementComplexF = l_FRespMeas * fft1
        Dim retMeas As MeasurementF = conv1.FourierTransform(Nothing)

        Dim iscale As Double = Math.Sqrt(conv1.NbrCols * conv1.NbrRows)
        Dim arr1 As Single(,) = retMeas.GetTristimulusArray(MeasurementBase.TristimlusType.Y)
        If arr1 IsNot Nothing Then
            MelbeviaCommonCS.UnSafe.ScaleArray(arr1, iscale)
        End If

        retMeas.Crop(region1)
        retMeas.CenterCol = Measurement.CenterCol
        retMeas.CenterRow = Measurement.CenterRow

        Return retMeas
    End Function

    ''' <summary>
    ''' Smooths the selected channels NbrIterations times on the GPU, each pass working on the
    ''' previous result inside a clone of the input. Zero or fewer iterations return the clone
    ''' unchanged.
    ''' </summary>
    Public Function SmoothGPU(Measurement As MeasurementF, TristimType As TristimType, BlockSize As Size, NbrIterations As Integer, Rect As Rectangle, Threshold As Single) As MeasurementF
        Dim Meas1 As MeasurementF = Measurement.Clone
        For i As Integer = 1 To NbrIterations
            If (TristimType = TristimType.Y) Or (TristimType = TristimType.All) Then
                Meas1.TristimulusArray(MeasurementBase.TristimlusType.Y) = Melbevia.Gpu.GPU.DoSmoothThreshold(Meas1.TristimulusArray(MeasurementBase.TristimlusType.Y), BlockSize, Threshold, False)
            End If
            ' X and Z are smoothed only for XYZ content, whatever TristimType asks. Y is smoothed
            ' for Y or All on any content.
            If Measurement.Content = MeasurementBase.MeasurementContentType.TristimulusXYZ Then
                If (TristimType = TristimType.X) Or (TristimType = TristimType.All) Then
                    Meas1.TristimulusArray(MeasurementBase.TristimlusType.X) = Melbevia.Gpu.GPU.DoSmoothThreshold(Meas1.TristimulusArray(MeasurementBase.TristimlusType.X), BlockSize, Threshold, False)
                End If
                If (TristimType = TristimType.Z) Or (TristimType = TristimType.All) Then
                    Meas1.TristimulusArray(MeasurementBase.TristimlusType.Z) = Melbevia.Gpu.GPU.DoSmoothThreshold(Meas1.TristimulusArray(MeasurementBase.TristimlusType.Z), BlockSize, Threshold, False)
                End If
            End If
        Next
        Return Meas1
    End Function

End Module
