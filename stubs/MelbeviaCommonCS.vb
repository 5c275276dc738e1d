' Replacement for MelbeviaCommonCS, the maker's numeric library, which is not available here:
' only the members that ImageProcess.vb calls. MathNet.Numerics does the Fourier transforms.
Namespace MelbeviaCommonCS.Fourier

    Public Structure ComplexF
        Public Re As Single
        Public Im As Single
    End Structure

    Public Class FourierTransform
        Public Delegate Function ForwardFourierTransformDelegate(Data As Single(,)) As ComplexF()

        ''' <summary>
        ''' The default forward transform: element (c, r) at c + r * NbrCols, scaled by
        ''' 1 / Sqrt(NbrCols * NbrRows).
        ''' </summary>
        Public Shared Function Forward(Data As Single(,)) As ComplexF()
            Dim l_NbrCols As Integer = (Data.GetUpperBound(0) + 1)
            Dim l_NbrRows As Integer = (Data.GetUpperBound(1) + 1)
            Dim l_Data(l_NbrCols * l_NbrRows - 1) As MathNet.Numerics.Complex32
            For i As Integer = 0 To l_NbrCols - 1
                For j As Integer = 0 To l_NbrRows - 1
                    l_Data(i + j * l_NbrCols) = New MathNet.Numerics.Complex32(Data(i, j), 0)
                Next
            Next
            Transform2D(l_Data, l_NbrCols, l_NbrRows, True)
            Return Array.ConvertAll(l_Data, Function(c) New ComplexF With {.Re = c.Real, .Im = c.Imaginary})
        End Function

        ''' <summary>
        ''' MathNet's one-dimensional transform along the rows, then along the columns; its 2-D
        ''' call is not supported by the managed provider.
        ''' </summary>
        Friend Shared Sub Transform2D(Data As MathNet.Numerics.Complex32(), NbrCols As Integer, NbrRows As Integer, Forward As Boolean)
            Dim l_Row(NbrCols - 1) As MathNet.Numerics.Complex32
            For r As Integer = 0 To NbrRows - 1
                Array.Copy(Data, r * NbrCols, l_Row, 0, NbrCols)
                Transform1D(l_Row, Forward)
                Array.Copy(l_Row, 0, Data, r * NbrCols, NbrCols)
            Next
            Dim l_Col(NbrRows - 1) As MathNet.Numerics.Complex32
            For c As Integer = 0 To NbrCols - 1
                For r As Integer = 0 To NbrRows - 1
                    l_Col(r) = Data(c + r * NbrCols)
                Next
                Transform1D(l_Col, Forward)
                For r As Integer = 0 To NbrRows - 1
                    Data(c + r * NbrCols) = l_Col(r)
                Next
            Next
        End Sub

        Private Shared Sub Transform1D(Data As MathNet.Numerics.Complex32(), Forward As Boolean)
            If Forward Then
                MathNet.Numerics.IntegralTransforms.Fourier.Forward(Data, MathNet.Numerics.IntegralTransforms.FourierOptions.Default)
            Else
                MathNet.Numerics.IntegralTransforms.Fourier.Inverse(Data, MathNet.Numerics.IntegralTransforms.FourierOptions.Default)
            End If
        End Sub
    End Class

    Public Class InverseFourierTransform
        Public Delegate Function InverseFourierTransformDelegate(Data As ComplexF(), NbrCols As Integer, NbrRows As Integer) As Single(,)

        ''' <summary>
        ''' The default inverse transform, scaled as the forward one; gives the real parts.
        ''' </summary>
        Public Shared Function Inverse(Data As ComplexF(), NbrCols As Integer, NbrRows As Integer) As Single(,)
            Dim l_Data As MathNet.Numerics.Complex32() = Array.ConvertAll(Data, Function(c) New MathNet.Numerics.Complex32(c.Re, c.Im))
            FourierTransform.Transform2D(l_Data, NbrCols, NbrRows, False)
            Dim l_OutArray(NbrCols - 1, NbrRows - 1) As Single
            For i As Integer = 0 To NbrCols - 1
                For j As Integer = 0 To NbrRows - 1
                    l_OutArray(i, j) = l_Data(i + j * NbrCols).Real
                Next
            Next
            Return l_OutArray
        End Function
    End Class

    ''' <summary>
    ''' Stand-in for the Intel IPP transform wrapper: computes the default forward transform.
    ''' </summary>
    Public Class ippDFT
        Private mData As Single(,)

        Public Sub New(Data As Single(,))
            mData = Data
        End Sub

        Public Function Forward() As ComplexF()
            Return FourierTransform.Forward(mData)
        End Function
    End Class

End Namespace

Namespace MelbeviaCommonCS

    Public Class ImageProcessUnSafe
        ''' <summary>
        ''' Each pixel becomes the mean of the KernelSize box centred on it, clipped at the border.
        ''' An empty Rect means the whole image; else pixels outside Rect keep their value.
        ''' </summary>
        Public Shared Function JJJWSmoothFLargeNT(Data As Single(,), KernelSize As Size, Rect As Rectangle) As Single(,)
            Return BoxSmooth(Data, KernelSize, Rect, Single.PositiveInfinity)
        End Function

        ''' <summary>
        ''' Box mean over those pixels whose value is within Threshold of the centre pixel's.
        ''' </summary>
        Friend Shared Function BoxSmooth(Data As Single(,), Box As Size, Rect As Rectangle, Threshold As Single) As Single(,)
            Dim l_NbrCols As Integer = (Data.GetUpperBound(0) + 1)
            Dim l_NbrRows As Integer = (Data.GetUpperBound(1) + 1)
            Dim l_OutArray As Single(,) = Data.Clone()
            For x As Integer = 0 To l_NbrCols - 1
                For y As Integer = 0 To l_NbrRows - 1
                    If Rect.IsEmpty OrElse Rect.Contains(x, y) Then
                        Dim l_Sum As Double = 0
                        Dim l_Count As Integer = 0
                        For i As Integer = Math.Max(x - Box.Width \ 2, 0) To Math.Min(x - Box.Width \ 2 + Box.Width - 1, l_NbrCols - 1)
                            For j As Integer = Math.Max(y - Box.Height \ 2, 0) To Math.Min(y - Box.Height \ 2 + Box.Height - 1, l_NbrRows - 1)
                                If Math.Abs(Data(i, j) - Data(x, y)) <= Threshold Then
                                    l_Sum += Data(i, j)
                                    l_Count += 1
                                End If
                            Next
                        Next
                        l_OutArray(x, y) = CSng(l_Sum / l_Count)
                    End If
                Next
            Next
            Return l_OutArray
        End Function
    End Class

    Public Class UnSafe
        Public Shared Sub ScaleArray(Data As Single(,), Scale As Double)
            For i As Integer = 0 To Data.GetUpperBound(0)
                For j As Integer = 0 To Data.GetUpperBound(1)
                    Data(i, j) = CSng(Data(i, j) * Scale)
                Next
            Next
        End Sub
    End Class

End Namespace
