' Replacement for Melbevia.Gpu, the maker's GPU library: a stand-in for a GPU device, which is
' not here. It computes on the CPU: only the members that ImageProcess.vb calls.
Namespace Melbevia.Gpu

    Public Class CudaInterface
        ''' <summary>
        ''' Output, Input and Kernel address pinned Single(,) arrays (second index fastest).
        ''' Output(x, y) sums Kernel(i, j) * Input(x + KernelWidth \ 2 - i, y + KernelHeight \ 2 - j),
        ''' each coordinate clamped into the image. KernelRows and KernelCols repeat the kernel's
        ''' height and width and are unused here.
        ''' </summary>
        Public Shared Sub convolutionClampToBorderCPU(Output As IntPtr, Input As IntPtr, Kernel As IntPtr, ImageWidth As Integer, ImageHeight As Integer,
                                                      KernelWidth As Integer, KernelHeight As Integer, KernelRows As Integer, KernelCols As Integer)
            Dim l_Input(ImageWidth * ImageHeight - 1) As Single
            Dim l_Kernel(KernelWidth * KernelHeight - 1) As Single
            Dim l_Output(ImageWidth * ImageHeight - 1) As Single
            Marshal.Copy(Input, l_Input, 0, l_Input.Length)
            Marshal.Copy(Kernel, l_Kernel, 0, l_Kernel.Length)
            For x As Integer = 0 To ImageWidth - 1
                For y As Integer = 0 To ImageHeight - 1
                    Dim l_Sum As Single = 0
                    For i As Integer = 0 To KernelWidth - 1
                        For j As Integer = 0 To KernelHeight - 1
                            Dim xx As Integer = Math.Min(Math.Max(x + KernelWidth \ 2 - i, 0), ImageWidth - 1)
                            Dim yy As Integer = Math.Min(Math.Max(y + KernelHeight \ 2 - j, 0), ImageHeight - 1)
                            l_Sum += l_Kernel(i * KernelHeight + j) * l_Input(xx * ImageHeight + yy)
                        Next
                    Next
                    l_Output(x * ImageHeight + y) = l_Sum
                Next
            Next
            Marshal.Copy(l_Output, 0, Output, l_Output.Length)
        End Sub
    End Class

    Public Class GPU
        Public Structure Complex_f
            Public Re As Single
            Public Im As Single
        End Structure

        ''' <summary>
        ''' The same layout and scaling as the default forward transform, which does the work.
        ''' </summary>
        Public Shared Function DoForwardDFT(Data As Single(,)) As Complex_f()
            Return Array.ConvertAll(FourierTransform.Forward(Data), Function(c) New Complex_f With {.Re = c.Re, .Im = c.Im})
        End Function

        Public Shared Function DoInverseDFT(Data As Complex_f(), NbrCols As Integer, NbrRows As Integer) As Single(,)
            Return InverseFourierTransform.Inverse(Array.ConvertAll(Data, Function(c) New ComplexF With {.Re = c.Re, .Im = c.Im}), NbrCols, NbrRows)
        End Function

        ''' <summary>
        ''' Each pixel becomes the mean of those pixels of the BlockSize box centred on it (clipped
        ''' at the border) whose value is within Threshold of its own. flag is unused here.
        ''' </summary>
        Public Shared Function DoSmoothThreshold(Data As Single(,), BlockSize As Size, Threshold As Single, flag As Boolean) As Single(,)
            Return ImageProcessUnSafe.BoxSmooth(Data, BlockSize, New Rectangle, Threshold)
        End Function
    End Class

End Namespace
