' Replacement for MelbeviaCommon, the maker's measurement library, which is not available here:
' only the members that ImageProcess.vb calls.
Namespace MelbeviaCommon

    Public Enum TristimType
        X
        Y
        Z
        All
    End Enum

    Public MustInherit Class MeasurementBase
        Public Enum TristimlusType
            X = 0
            Y = 1
            Z = 2
        End Enum

        Public Enum MeasurementContentType
            Luminance
            TristimulusXYZ
        End Enum

        Public Property NbrCols As Integer
        Public Property NbrRows As Integer
        Public Property CenterCol As Integer
        Public Property CenterRow As Integer

        ''' <summary>
        ''' Copies the sizes and the centre to Target and returns it.
        ''' </summary>
        Protected Function CopyBaseTo(Of T As MeasurementBase)(Target As T) As T
            Target.NbrCols = NbrCols
            Target.NbrRows = NbrRows
            Target.CenterCol = CenterCol
            Target.CenterRow = CenterRow
            Return Target
        End Function
    End Class

    Public Class MeasurementF
        Inherits MeasurementBase

        Private mArrays As Single()(,) = {Nothing, Nothing, Nothing}

        ''' <summary>
        ''' The stored array itself, not a copy.
        ''' </summary>
        Public Property TristimulusArray(Tris As TristimlusType) As Single(,)
            Get
                Return mArrays(Tris)
            End Get
            Set(value As Single(,))
                mArrays(Tris) = value
            End Set
        End Property

        Public Function GetTristimulusArray(Tris As TristimlusType) As Single(,)
            Return mArrays(Tris)
        End Function

        Public Function GetTristimulusArrayF(Tris As TristimlusType) As Single(,)
            Return mArrays(Tris)
        End Function

        ''' <summary>
        ''' Any array may be Nothing; NbrCols and NbrRows follow the arrays given.
        ''' </summary>
        Public Sub SetTristimulusArrays(X As Single(,), Y As Single(,), Z As Single(,))
            mArrays = {X, Y, Z}
            For Each arr As Single(,) In mArrays
                If arr IsNot Nothing Then
                    NbrCols = (arr.GetUpperBound(0) + 1)
                    NbrRows = (arr.GetUpperBound(1) + 1)
                End If
            Next
        End Sub

        Public ReadOnly Property Content As MeasurementContentType
            Get
                Return If(Array.IndexOf(mArrays, Nothing) < 0, MeasurementContentType.TristimulusXYZ, MeasurementContentType.Luminance)
            End Get
        End Property

        Public Function Clone() As MeasurementF
            Dim l_Meas As MeasurementF = CloneBase()
            l_Meas.mArrays = Array.ConvertAll(mArrays, Function(arr) If(arr Is Nothing, Nothing, CType(arr.Clone(), Single(,))))
            Return l_Meas
        End Function

        Public Function CloneBase() As MeasurementF
            Return CopyBaseTo(New MeasurementF)
        End Function

        ''' <summary>
        ''' Keeps columns Rect.X to Rect.X + Rect.Width and rows Rect.Y to Rect.Y + Rect.Height,
        ''' both ends included.
        ''' </summary>
        Public Sub Crop(Rect As Rectangle)
            Dim l_Arrays As Single()(,) = {Nothing, Nothing, Nothing}
            For t As Integer = 0 To 2
                If mArrays(t) IsNot Nothing Then
                    Dim l_OutArray(Rect.Width, Rect.Height) As Single
                    For i As Integer = 0 To Rect.Width
                        For j As Integer = 0 To Rect.Height
                            l_OutArray(i, j) = mArrays(t)(Rect.X + i, Rect.Y + j)
                        Next
                    Next
                    l_Arrays(t) = l_OutArray
                End If
            Next
            SetTristimulusArrays(l_Arrays(0), l_Arrays(1), l_Arrays(2))
        End Sub

        ''' <summary>
        ''' Each present channel through forwardMethod, or the default transform when it is Nothing.
        ''' </summary>
        Public Function FourierTransform(forwardMethod As Fourier.FourierTransform.ForwardFourierTransformDelegate) As MeasurementComplexF
            If forwardMethod Is Nothing Then
                forwardMethod = AddressOf Fourier.FourierTransform.Forward
            End If
            Dim l_Data As ComplexF()() = Array.ConvertAll(mArrays, Function(arr) If(arr Is Nothing, Nothing, forwardMethod(arr)))
            Dim l_Meas As MeasurementComplexF = CopyBaseTo(New MeasurementComplexF)
            l_Meas.SetDataArrays(l_Data(0), l_Data(1), l_Data(2), NbrCols, NbrRows)
            Return l_Meas
        End Function
    End Class

    Public Class MeasurementComplexF
        Inherits MeasurementBase

        Private mData As ComplexF()() = {Nothing, Nothing, Nothing}

        Public Sub SetDataArrays(X As ComplexF(), Y As ComplexF(), Z As ComplexF(), NbrCols As Integer, NbrRows As Integer)
            mData = {X, Y, Z}
            Me.NbrCols = NbrCols
            Me.NbrRows = NbrRows
        End Sub

        ''' <summary>
        ''' Copies the arrays when DeepCopy is True, shares them when False.
        ''' </summary>
        Public Function Clone(DeepCopy As Boolean) As MeasurementComplexF
            Dim l_Meas As MeasurementComplexF = CopyBaseTo(New MeasurementComplexF)
            l_Meas.mData = Array.ConvertAll(mData, Function(arr) If(DeepCopy AndAlso arr IsNot Nothing, CType(arr.Clone(), ComplexF()), arr))
            Return l_Meas
        End Function

        Private ReadOnly Property YOnly As Boolean
            Get
                Return mData(0) Is Nothing AndAlso mData(2) Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Element-wise product, channel by channel; when one side holds Y alone, its Y multiplies
        ''' every channel of the other. A channel that one side lacks stays Nothing.
        ''' </summary>
        Public Shared Operator *(a As MeasurementComplexF, b As MeasurementComplexF) As MeasurementComplexF
            Dim l_Data As ComplexF()() = {Nothing, Nothing, Nothing}
            For t As Integer = 0 To 2
                Dim l_A As ComplexF() = If(a.YOnly AndAlso Not b.YOnly, a.mData(1), a.mData(t))
                Dim l_B As ComplexF() = If(b.YOnly AndAlso Not a.YOnly, b.mData(1), b.mData(t))
                If l_A IsNot Nothing AndAlso l_B IsNot Nothing Then
                    Dim l_Product(l_A.GetUpperBound(0)) As ComplexF
                    For k As Integer = 0 To l_A.GetUpperBound(0)
                        l_Product(k).Re = l_A(k).Re * l_B(k).Re - l_A(k).Im * l_B(k).Im
                        l_Product(k).Im = l_A(k).Re * l_B(k).Im + l_A(k).Im * l_B(k).Re
                    Next
                    l_Data(t) = l_Product
                End If
            Next
            Return a.CopyBaseTo(New MeasurementComplexF With {.mData = l_Data})
        End Operator

        ''' <summary>
        ''' Each present channel through inverseMethod, or the default inverse when it is Nothing.
        ''' </summary>
        Public Function FourierTransform(inverseMethod As InverseFourierTransform.InverseFourierTransformDelegate) As MeasurementF
            If inverseMethod Is Nothing Then
                inverseMethod = AddressOf InverseFourierTransform.Inverse
            End If
            Dim l_Arrays As Single()(,) = Array.ConvertAll(mData, Function(arr) If(arr Is Nothing, Nothing, inverseMethod(arr, NbrCols, NbrRows)))
            Dim l_Meas As MeasurementF = CopyBaseTo(New MeasurementF)
            l_Meas.SetTristimulusArrays(l_Arrays(0), l_Arrays(1), l_Arrays(2))
            Return l_Meas
        End Function
    End Class

    ''' <summary>
    ''' KernelSize x KernelSize samples of a Gaussian centred on the middle, with sigma
    ''' (KernelSize / 2) / pi, summing to 1.
    ''' </summary>
    Public Class GaussianFilter
        Public ReadOnly Property Kernel As Single(,)

        Public Sub New(KernelSize As Integer)
            Dim sigma As Double = (KernelSize / 2) / Math.PI
            Dim l_Centre As Double = (KernelSize - 1) / 2
            Dim l_Kernel(KernelSize - 1, KernelSize - 1) As Single
            Dim l_Sum As Double = 0
            For i As Integer = 0 To KernelSize - 1
                For j As Integer = 0 To KernelSize - 1
                    l_Kernel(i, j) = CSng(Math.Exp(-((i - l_Centre) ^ 2 + (j - l_Centre) ^ 2) / (2 * sigma * sigma)))
                    l_Sum += l_Kernel(i, j)
                Next
            Next
            UnSafe.ScaleArray(l_Kernel, 1 / l_Sum)
            Kernel = l_Kernel
        End Sub
    End Class

    Public Module ImageProcess
        ''' <summary>
        ''' A clone with every present channel divided by the sum of the kernel's weights. a and b
        ''' are passed as Nothing by the only caller and are unused here.
        ''' </summary>
        Public Function AdjustMeasurement(Kernel As Single(,), Measurement As MeasurementF, a As Object, b As Object) As MeasurementF
            Dim l_Sum As Double = 0
            For Each weight As Single In Kernel
                l_Sum += weight
            Next
            Dim l_Meas As MeasurementF = Measurement.Clone()
            For t As Integer = 0 To 2
                Dim arr As Single(,) = l_Meas.GetTristimulusArray(t)
                If arr IsNot Nothing Then
                    UnSafe.ScaleArray(arr, 1 / l_Sum)
                End If
            Next
            Return l_Meas
        End Function
    End Module

    Public Class MoireRegionFilter
        ''' <summary>
        ''' Borders is "left,right,top,bottom". Zero pads every present channel in place and
        ''' returns the region that holds the original data, in the convention of Crop.
        ''' </summary>
        Public Shared Function ApplyPadding(Measurement As MeasurementF, Borders As String) As Rectangle
            Dim b As Integer() = Array.ConvertAll(Borders.Split(","c), AddressOf Integer.Parse)
            Dim l_Region As New Rectangle(b(0), b(2), Measurement.NbrCols - 1, Measurement.NbrRows - 1)
            Dim l_Arrays As Single()(,) = {Nothing, Nothing, Nothing}
            For t As Integer = 0 To 2
                Dim arr As Single(,) = Measurement.GetTristimulusArray(t)
                If arr IsNot Nothing Then
                    Dim l_OutArray(arr.GetUpperBound(0) + b(0) + b(1), arr.GetUpperBound(1) + b(2) + b(3)) As Single
                    For i As Integer = 0 To arr.GetUpperBound(0)
                        For j As Integer = 0 To arr.GetUpperBound(1)
                            l_OutArray(i + b(0), j + b(2)) = arr(i, j)
                        Next
                    Next
                    l_Arrays(t) = l_OutArray
                End If
            Next
            Measurement.SetTristimulusArrays(l_Arrays(0), l_Arrays(1), l_Arrays(2))
            Return l_Region
        End Function
    End Class

End Namespace
