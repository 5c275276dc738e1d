Module TestHelpers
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

    Sub AssertArray(Expected As Single(,), Actual As Single(,))
        Assert.Equal(Expected.GetUpperBound(0), Actual.GetUpperBound(0))
        Assert.Equal(Expected.GetUpperBound(1), Actual.GetUpperBound(1))
        For i As Integer = 0 To Expected.GetUpperBound(0)
            For j As Integer = 0 To Expected.GetUpperBound(1)
                Assert.Equal(Expected(i, j), Actual(i, j), 3)
            Next
        Next
    End Sub
End Module
