' The maker's MyClassLibrary library, written anew with only the member this page calls.
Namespace Global.MyClassLibrary
    Public Class DataFun
        'the Text of a Label or TextBox (trimmed when parTrim), empty for Nothing
        Public Shared Function CTypeObject(ByVal parControl As Object, ByVal parTrim As Boolean) As String
            If parControl Is Nothing Then Return ""
            Dim myText As String = CType(parControl, System.Web.UI.ITextControl).Text
            Return If(parTrim, Trim(myText), myText)
        End Function
    End Class
End Namespace
