''' <summary>
''' Cascades LTISystem sections in series, starting at index 0. Item passes a sample through each
''' section in turn, and Response multiplies their frequency responses. The slots start as Nothing,
''' so every section must be set through the default Section property before Clear, Item or Filter
''' is used.
''' </summary>
Public Class LTISystemChain
    Private _nsection As Integer = 0
    Private _section() As LTISystem

    Sub New(ByVal n As Integer)
        _nsection = n
        ' An n of 0 gives an empty array, so the loops below do nothing.
        ReDim _section(_nsection - 1)
    End Sub

    ReadOnly Property NSection() As Integer
        Get
            Return _nsection
        End Get
    End Property

    Default Property Section(ByVal idx As Integer) As LTISystem
        Get
            Return _section(idx)
        End Get
        Set(ByVal Value As LTISystem)
            _section(idx) = Value
        End Set
    End Property

    Sub Clear()
        For n As Integer = 0 To _nsection - 1
            _section(n).Clear()
        Next
    End Sub

    ReadOnly Property Item(ByVal ival As Double) As Double
        Get
            For n As Integer = 0 To _nsection - 1
                ' Each section keeps its own state, so one read advances all of them by one
                ' sample.
                ival = _section(n)(ival)
            Next
            Item = ival
        End Get
    End Property

    Function Filter(ByRef iwv As Waveform) As Waveform
        Dim owv As New Waveform(iwv.Count, iwv.Rate)

        Clear()
        For i As Integer = iwv.First To iwv.Last
            owv(i) = Item(iwv(i))
        Next

        Filter = owv
    End Function

    Function Filter(ByRef iwv As Signal) As Signal
        Dim owv As New Signal(iwv.Count, iwv.Rate)

        ' Clearing every section makes each call start from zero state, independent of earlier
        ' samples.
        Clear()
        For i As Integer = iwv.First To iwv.Last
            owv(i) = CShort(Item(iwv(i)))
        Next

        Filter = owv
    End Function

    ReadOnly Property Response(ByVal freq As Double) As Complex
        Get
            ' An empty chain passes its input unchanged: response 1.
            If _nsection = 0 Then Return New Complex(1, 0)

            Dim tot As Complex = _section(0).Response(freq)

            For n As Integer = 1 To _nsection - 1
                tot *= _section(n).Response(freq)
            Next

            Return tot
        End Get
    End Property

End Class
