' Stand-in for R_Common.R_Exception, the maker's error collector, which cannot be had here.
' Only the members that R_Sender calls.
Namespace R_Common

    Public Class R_Error
        Public Property ErrCode As String
        Public Property ErrDescp As String
    End Class

    Public Class R_Exception
        Inherits Exception

        Private ReadOnly moErrors As New List(Of R_Error)

        Public Sub Add(ByVal pcCode As String, ByVal pcDescp As String)
            moErrors.Add(New R_Error With {.ErrCode = pcCode, .ErrDescp = pcDescp})
        End Sub

        Public Sub Add(ByVal poEx As Exception)
            Add(poEx.GetType().Name, poEx.Message)
        End Sub

        Public ReadOnly Property Haserror As Boolean
            Get
                Return moErrors.Count > 0
            End Get
        End Property

        Public Function GetErrorList() As List(Of R_Error)
            Return moErrors
        End Function

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Join(Environment.NewLine, moErrors.Select(Function(e) e.ErrDescp))
            End Get
        End Property

        Public Sub ThrowExceptionIfErrors()
            If Haserror Then
                Throw Me
            End If
        End Sub

    End Class

End Namespace
