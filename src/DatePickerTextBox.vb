' The maker's TM.ServerControl date picker, written anew: the page reads and writes only its Text.
Namespace Global.TM.ServerControl
    Public Class DatePickerTextBox
        Inherits System.Web.UI.WebControls.TextBox
    End Class
End Namespace
