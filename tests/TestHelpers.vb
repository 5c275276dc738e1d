Module TestHelpers
    Friend ReadOnly Y As MeasurementBase.TristimlusType = MeasurementBase.TristimlusType.Y

    Function Measurement(X As Single(,), Y As Single(,), Z As Single(,)) As MeasurementF
        Dim l_Meas As New MeasurementF
        l_Meas.SetTristimulusArrays(X, Y, Z)
        Return l_Meas
    End Function

    ''' <summary>
    ''' An image of zeros with Value at (Col, Row).
    ''' </summary>
    Function Impulse(NbrCols As Integer, NbrRows As Integer, Col As Integer, Row As Integer, Optional Value As Single = 1) As Single(,)
        Dim l_Image(NbrCols - 1, NbrRows - 1) As Single
        l_Image(Col, Row) = Value
        Return l_Image
    End Function

    ''' <summary>
    ''' A kernel of distinct weights, so that a flip or a transposition shows, summing to 1.
    ''' </summary>
    Function Ramp(NbrCols As Integer, NbrRows As Integer) As Single(,)
        Dim l_Count As Integer = NbrCols * NbrRows
        Dim l_Kernel(NbrCols - 1, NbrRows - 1) As Single
        For i As Integer = 0 To NbrCols - 1
            For j As Integer = 0 To NbrRows - 1
                l_Kernel(i, j) = (1 + i + NbrCols * j) / (l_Count * (l_Count + 1) / 2)
            Next
        Next
        Return l_Kernel
    End Function

    ''' <summary>
    ''' The convolution of a unit pixel at (Col, Row) with Kernel: the kernel with its centre on the pixel.
    ''' </summary>
    Function Placed(NbrCols As Integer, NbrRows As Integer, Col As Integer, Row As Integer, Kernel As Single(,)) As Single(,)
        Dim l_Image(NbrCols - 1, NbrRows - 1) As Single
        For i As Integer = 0 To Kernel.GetUpperBound(0)
            For j As Integer = 0 To Kernel.GetUpperBound(1)
                l_Image(Col + i - (Kernel.GetUpperBound(0) + 1) \ 2, Row + j - (Kernel.GetUpperBound(1) + 1) \ 2) = Kernel(i, j)
            Next
        Next
        Return l_Image
    End Function

    Sub AssertArray(Expected As Single(,), Actual As Single(,))
        Assert.Equal(Expected.GetUpperBound(0), Actual.GetUpperBound(0))
        Assert.Equal(Expected.GetUpperBound(1), Actual.GetUpperBound(1))
        For i As Integer = 0 To Expected.GetUpperBound(0)
            For j As Integer = 0 To Expected.GetUpperBound(1)
                Assert.Equal(Expected(i, j), Actual(i, j), 4)
            Next
        Next
    End Sub
End Module
