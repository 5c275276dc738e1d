Imports MelbeviaCommon

' Blurs one bright pixel of a small luminance (Y only) measurement and prints the result.
Module Program
    Sub Main()
        Dim l_Image(7, 7) As Single
        l_Image(3, 3) = 100
        Dim l_Meas As New MeasurementF
        l_Meas.SetTristimulusArrays(Nothing, l_Image, Nothing)

        Dim l_Blurred As Single(,) = Melbevia.ImageProcess.ListConvolveGaussianNew(New GaussianFilter(5), l_Meas)

        For j As Integer = 0 To l_Blurred.GetUpperBound(1)
            For i As Integer = 0 To l_Blurred.GetUpperBound(0)
                Console.Write(l_Blurred(i, j).ToString("0.00").PadLeft(7))
            Next
            Console.WriteLine()
        Next
    End Sub
End Module
