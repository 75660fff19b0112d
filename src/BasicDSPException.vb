''' <summary>
''' Exception type for the DSP classes; its text form prefixes the type name and appends the stack
''' trace.
''' </summary>
Public Class BasicDSPException : Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
    Public Overrides Function ToString() As String
        Return "BasicDSPException: " & Me.Message & " " & Me.StackTrace
    End Function
End Class
